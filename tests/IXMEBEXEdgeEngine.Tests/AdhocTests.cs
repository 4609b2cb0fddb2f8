using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEXEdgeEngine.Tests;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>Runs stubs/PrinterWeb/start.sh (the printer's web pages on 127.0.0.1:80, needs root) while the tests of its class run.</summary>
    public sealed class PrinterWebStandIn : IDisposable
    {
        private readonly StandIn _process = new StandIn("PrinterWeb/start.sh", "", null);

        public PrinterWebStandIn()
        {
            StandIn.Until(() =>
            {
                try { new System.Net.WebClient().DownloadString("http://127.0.0.1/"); return true; }
                catch (System.Net.WebException) { return false; }
            }, TimeSpan.FromSeconds(10), "the printer web page stand-in (stubs/PrinterWeb/start.sh needs root and python3)");
        }

        public void Dispose() => _process.Dispose();
    }

    /// <summary>The ad-hoc scan's mibwalk file and web crawl against the snmpd and printer web page stand-ins.</summary>
    [Collection("snmpd")]
    public class AdhocTests : IClassFixture<PrinterWebStandIn>
    {
        private readonly SnmpStandIn _snmpd;

        public AdhocTests(SnmpStandIn snmpd, PrinterWebStandIn web)
        {
            _snmpd = snmpd;
        }

        private static Dictionary<string, string> Entries(byte[] zip)
        {
            using (var archive = new ZipArchive(new MemoryStream(zip)))
                return archive.Entries.ToDictionary(e => e.FullName, e => new StreamReader(e.Open()).ReadToEnd());
        }

        [Fact]
        public async Task WebCrawlStoresEachPageOnceWithLinksToTheArchivesPathsAndAReadme()
        {
            var zip = new MemoryStream();
            using (var archive = new ZipArchive(zip, ZipArchiveMode.Create, true))
                await new WebCrawl(new Uri("http://127.0.0.1/")).RunAsync(archive, new CancellationTokenSource(60_000));
            var files = Entries(zip.ToArray());

            Assert.Equal(new[] { "127.0.0.1-Readme.md", "127.0.0.1/index.html", "127.0.0.1/info.html", "127.0.0.1/info/supplies.html", "127.0.0.1/logo.png", "127.0.0.1/status.html", "127.0.0.1/style.css" },
                files.Keys.OrderBy(x => x, StringComparer.Ordinal));
            Assert.Contains("ecidca-webcrawl-v1", files["127.0.0.1-Readme.md"]);
            Assert.Contains("Crawled page count:** 8", files["127.0.0.1-Readme.md"]);
            Assert.DoesNotContain("TIMED OUT", files["127.0.0.1-Readme.md"]);
            Assert.Equal("PNG", files["127.0.0.1/logo.png"].Substring(1, 3));
            Assert.Contains("color: #036", files["127.0.0.1/style.css"]);

            var index = files["127.0.0.1/index.html"];
            Assert.Contains("href=\"../127.0.0.1/status.html\"", index);
            Assert.Contains("href=\"info/supplies.html\"", index);
            Assert.Contains("href=\"../127.0.0.1/info.html\"", index);
            Assert.Contains("href=\"../127.0.0.1/style.css\"", index);
            Assert.Contains("src=\"../127.0.0.1/logo.png\"", index);
            Assert.Contains("href=\"http://127.0.0.2/elsewhere.html\"", index);
            Assert.Contains("href=\"http://127.0.0.2/help\"", index);
            Assert.Contains("href=\"//127.0.0.2/help\"", index);
            Assert.Contains("href=\"#top\"", index);
            Assert.Contains("href=\"../../127.0.0.1/status.html\"", files["127.0.0.1/info/supplies.html"]);
            Assert.Contains("href=\"../style.css\"", files["127.0.0.1/info/supplies.html"]);
        }

        [Fact]
        public async Task MibwalkFileHoldsEveryOidInOrderUpToTheEndOfTheMib()
        {
            var device = await new SnmpDiscoveryRunner(_snmpd.Scans).InitialQueryAsync(NLog.LogManager.GetLogger("test"), SnmpStandIn.Agent, new[] { Common.Models.SnmpProperties.V1Public });
            var file = await new Mibwalk(device, _snmpd.Snmp).RunAsync(CancellationToken.None);

            Assert.StartsWith("pulse-mibwalk-v1", file);
            var oids = Regex.Matches(file, @"^(\d+(?:\.\d+)+) \(", RegexOptions.Multiline).Cast<Match>().Select(m => m.Groups[1].Value).ToList();
            Assert.Equal("1.3.6.1.2.1.1.1.0", oids.First());
            Assert.Contains("1.3.6.1.2.1.43.10.2.1.4.1.1 (counter) 123456", file);
            Assert.Equal(oids.OrderBy(x => x, new OidOrder()), oids);
            Assert.Contains($"**Total OIDs**: {oids.Count}", file);
            Assert.Contains("Successful End of Tree", file);
            Assert.Contains("ERROR: MIB-Walk validation could not be performed.", file); // no criteria checked here; the engine test has them
        }

        [Fact]
        public async Task AdhocScanRequestsThroughTheEngineArriveAsZipsAtTheHub()
        {
            using (var hub = new HubStandIn())
            {
                var engine = await RunningEngine.StartEngine(hub, RunningEngine.NewConfigFile(
                    "Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\nSnmpTimeout: 1000\nSnmpRetries: 0\n"),
                    new TaskCompletionSource<ExitCode>());
                try
                {
                    hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
                    hub.Send("AdhocScan [{\"Context\":\"both\",\"IPs\":[\"127.0.0.1\"],\"MibWalk\":true,\"WebScan\":true}]");
                    var both = Upload(hub);
                    hub.Send("AdhocScan [{\"Context\":\"web\",\"IPs\":[\"127.0.0.1\",\"127.0.0.3\"],\"WebScan\":true}]");
                    var web = Upload(hub);
                    var silent = Upload(hub);

                    Assert.Equal(new[] { "both", "Mibwalk, Webscan" }, new[] { (string)both.Item1["context"], (string)both.Item1["fileType"] });
                    Assert.StartsWith("Scan_127.0.0.1_", (string)both.Item1["fileName"]);
                    Assert.StartsWith("pulse-mibwalk-v1", both.Item2["127.0.0.1_mibwalk.md"]);
                    Assert.Contains("**prtMarkerLifeCount**: True", both.Item2["127.0.0.1_mibwalk.md"]);
                    Assert.Contains("Successful End of Tree", both.Item2["127.0.0.1_mibwalk.md"]);
                    Assert.Contains("NPI0EDGE01", both.Item2["127.0.0.1_device.json"]);
                    Assert.Contains("ecidca-webcrawl-v1", both.Item2["127.0.0.1-Readme.md"]);
                    Assert.Contains("127.0.0.1/status.html", both.Item2.Keys);

                    Assert.Equal(new[] { "web", "Webscan" }, new[] { (string)web.Item1["context"], (string)web.Item1["fileType"] });
                    Assert.Equal(new[] { "127.0.0.1-Readme.md", "127.0.0.1_device.json" }, web.Item2.Keys.Where(x => x.StartsWith("127.0.0.1_") || x.EndsWith(".md")).OrderBy(x => x, StringComparer.Ordinal));
                    Assert.Equal(new[] { "127.0.0.3_error.md" }, silent.Item2.Keys);
                    Assert.Contains("SNMP discovery failed", silent.Item2["127.0.0.3_error.md"]);
                }
                finally
                {
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }

        private static Tuple<JObject, Dictionary<string, string>> Upload(HubStandIn hub)
        {
            var upload = JObject.Parse(hub.WaitFor(line => line.Contains("\"upload\":\"fileupload\""), TimeSpan.FromSeconds(120)));
            return Tuple.Create(upload, Entries(File.ReadAllBytes((string)upload["savedTo"])));
        }

        private class OidOrder : IComparer<string>
        {
            public int Compare(string x, string y)
            {
                var a = x.Split('.').Select(uint.Parse).ToArray();
                var b = y.Split('.').Select(uint.Parse).ToArray();
                for (var i = 0; i < Math.Min(a.Length, b.Length); i++)
                    if (a[i] != b[i]) return a[i].CompareTo(b[i]);
                return a.Length.CompareTo(b.Length);
            }
        }
    }
}

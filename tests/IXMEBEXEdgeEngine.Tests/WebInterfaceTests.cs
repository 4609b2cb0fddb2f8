using System;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Engine.Tests;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>Each route family of the engine's local web interface, asked as the tray program (JSON) and as a browser (HTML).</summary>
    [Collection("snmpd")]
    public class WebInterfaceTests : IClassFixture<WebEngine>
    {
        private readonly WebEngine _web;

        public WebInterfaceTests(WebEngine web, SnmpStandIn snmpd)
        {
            _web = web;
        }

        private async Task<JToken> Json(string path, HttpStatusCode expected = HttpStatusCode.OK)
        {
            var (status, type, body) = await _web.Get(path, true);
            Assert.Equal(expected, status);
            Assert.Equal("application/json", type);
            return JToken.Parse(body);
        }

        private async Task<string> Html(string path, HttpStatusCode expected = HttpStatusCode.OK)
        {
            var (status, type, body) = await _web.Get(path, false);
            Assert.Equal(expected, status);
            Assert.Equal("text/html", type);
            return body;
        }

        [Fact]
        public async Task OverviewShowsTheEnginesStatusAndPort()
        {
            var status = JsonConvert.DeserializeObject<Status>((await Json("/")).ToString());
            Assert.True(status.HasActivation);
            Assert.Equal(_web.Port, status.GlobalStatus.WebUiPort);
            Assert.Equal("Not Started", status.DiscoveryCurrentStatus);
            using (var client = new WebClient())   // every address listens, not 127.0.0.1 alone
                Assert.Contains(status.EdgeId, client.DownloadString($"http://127.0.0.2:{_web.Port}/"));

            var html = await Html("/overview");
            Assert.Contains($"<title>{status.Version}</title>", html);
            Assert.Contains($"<td>{status.EdgeId}</td>", html);
        }

        [Fact]
        public async Task HostInfoAndConfigWithItsSecretsCensored()
        {
            var host = (await Json("/hostinfo")).ToObject<HostInfoWrapper>();
            Assert.False(string.IsNullOrEmpty(host.HostInfo.IXMEBEXBaseVersion));
            Assert.Contains($"<td>{host.HostInfo.Environment.Hostname}</td>", await Html("/hostinfo"));

            var config = (await Json("/config")).ToObject<Config>();
            Assert.Equal(_web.ConfigFile, config.Filepath);
            Assert.Equal(_web.Port.ToString(), config.Values["LocalWebPort"]);
            var sharedKey = (string)config.Values["SharedKey"];
            Assert.Equal(HubStandIn.SharedKey.Length, sharedKey.Length);
            Assert.Contains("****", sharedKey);

            var html = await Html("/config");
            Assert.Contains("<title>Configuration</title>", html);
            Assert.DoesNotContain(HubStandIn.SharedKey, html);
        }

        [Fact]
        public async Task DevicesListAFoundDeviceAndItsScannedValues()
        {
            _web.Hub.Send("UpdateConfig [{\"ScanRange\":{\"Hosts\":[\"127.0.0.1\"],\"Interval\":\"00:30:00\"},\"MeterInterval\":\"00:00:02\"}]");
            _web.Hub.WaitFor(line => line.Contains("\"method\":\"FoundDevice\""), TimeSpan.FromSeconds(30));
            _web.Hub.Send("DeviceScanInstructions [{\"Key\":\"127.0.0.1:161\",\"ServerDeviceId\":\"d1\",\"Scan\":[{\"Id\":\"snmp;1.3.6.1.2.1.1.5.0\",\"Interval\":\"Standard\"},{\"Id\":\"snmp;1.3.6.1.2.1.1.99.0\",\"Interval\":\"Standard\"}]}]");
            _web.Hub.WaitFor(line => line.Contains("\"method\":\"DataValueScanned\""), TimeSpan.FromSeconds(30));

            var device = (await Json("/devices")).Single(d => (string)d["Key"] == "127.0.0.1:161");
            Assert.Equal("d1", (string)device["ServerId"]);
            Assert.Contains("<a href=\"/devices/127.0.0.1:161\">127.0.0.1:161</a>", await Html("/devices"));

            var snapshot = await Json("/devices/d1");
            Assert.Equal("127.0.0.1:161", (string)snapshot["Key"]);
            var value = snapshot["Data"].Single(d => (string)d["ScanInstructionId"] == "snmp;1.3.6.1.2.1.1.5.0");
            Assert.Equal("4E.50.49.30.45.44.47.45.30.31", (string)value["Data"]); // NPI0EDGE01, as hex
            Assert.Equal("NoSuchName", (string)snapshot["Data"].Single(d => (string)d["ScanInstructionId"] == "snmp;1.3.6.1.2.1.1.99.0")["Data"]);
            Assert.Contains("<td>4E.50.49.30.45.44.47.45.30.31</td>", await Html("/devices/127.0.0.1"));

            // the hub's missing-data request is answered with the value once, under the interval it was scanned for
            _web.Hub.Send("HubHeartbeat [{\"MissingIxmebexValues\":{\"DeviceIpAddress\":\"127.0.0.1\",\"MissingData\":{\"snmp;1.3.6.1.2.1.1.5.0\":null}}}]");
            var resent = _web.Hub.WaitFor(line => line.Contains("\"method\":\"DataValueScanned\"") && line.Contains("\"Interval\":\"Standard\""), TimeSpan.FromSeconds(30));
            var packet = JObject.Parse(resent)["args"][0];   // the scans themselves report under Default_0_5_24_Hours
            Assert.Equal("NPI0EDGE01", (string)Assert.Single(packet["DataValues"])["Values"][0]["Data"]);
            Assert.Throws<TimeoutException>(() => _web.Hub.WaitFor(line => line.Contains("\"method\":\"DataValueScanned\"") && line.Contains("\"Interval\":\"ActScan\""), TimeSpan.FromSeconds(5)));
        }

        [Fact]
        public async Task AnUnknownDeviceOrPathIsANotFoundPage()
        {
            var error = (await Json("/devices/no-such-device", HttpStatusCode.NotFound))["error"];
            Assert.Equal(404, (int)error["statusCode"]);
            Assert.Equal("Not Found", (string)error["statusText"]);
            Assert.Contains("<h2>404 Not Found</h2>", await Html("/no/such/page", HttpStatusCode.NotFound));
        }

        [Fact]
        public async Task DiscoveryShowsItsStatus()
        {
            var discovery = await Json("/discovery");
            Assert.True(discovery is JObject o && o.ContainsKey("stats") && o.ContainsKey("excludedEndpoints"));
            Assert.Contains("<title>IXMEBEX Pulse - Discovery</title>", await Html("/discovery"));
        }

        [Fact]
        public async Task LogsListAndServeTheLogFilesButNoOtherFolder()
        {
            var logs = await Json("/logs");
            Assert.Contains(logs, l => (string)l["File"] == "ixmebex.log");
            Assert.Contains("<a href=\"/logs/ixmebex.log\">ixmebex.log</a>", await Html("/logs"));

            var (status, type, body) = await _web.Get("/logs/ixmebex.log", false);
            Assert.Equal("text/plain", type);
            Assert.Contains("Web Interface running on", body);

            var error = (await Json("/logs/..%2Fixmebex.config", HttpStatusCode.BadRequest))["error"];
            Assert.Equal("Invalid directory", (string)error["errorMessage"]);
            Assert.Contains("<p>Invalid directory</p>", await Html("/logs/..%2Fixmebex.config", HttpStatusCode.BadRequest));
        }

        [Fact]
        public async Task StatsShowScansSnmpAndTheQueue()
        {
            Assert.True((int)(await Json("/scanStats"))["Memory"]["Threads"] > 0);
            Assert.Contains("<th>Total scans</th>", await Html("/scanStats"));

            var stats = await Json("/stats?time=00:01:00");
            Assert.Equal("00:01:00", (string)stats["Timeframe"]);
            Assert.Contains(stats["SnmpQueuePriorityBreakdown"], p => (string)p["Priority"] == "Scan");
            Assert.Contains("Timeframe: 00:01:00", await Html("/stats?time=00:01:00"));

            Assert.IsType<JArray>((await Json("/stats/snmp"))["SnmpQueue"]);
            Assert.Contains("<title>PRIVILIX IXMEBEX - SNMP Queue</title>", await Html("/stats/snmp"));
        }

        [Fact]
        public async Task StaticFilesComeFromTheEngine()
        {
            var (status, type, body) = await _web.Get("/static/style.css", false);
            Assert.Equal(HttpStatusCode.OK, status);
            Assert.Equal("text/css", type);
        }
    }
}

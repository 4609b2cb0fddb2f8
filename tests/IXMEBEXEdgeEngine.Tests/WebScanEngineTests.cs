using System;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using IXMEBEXEdgeEngine.Tests;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>The hub's `web;` scan instructions for a device found by the engine, against the printer web pages stand-in.</summary>
    [Collection("snmpd")]
    public class WebScanEngineTests : IClassFixture<PrinterWebStandIn>
    {
        public WebScanEngineTests(SnmpStandIn snmpd, PrinterWebStandIn web) { }

        private static JToken DataValues(HubStandIn hub) =>
            JObject.Parse(hub.WaitFor(line => line.Contains("\"method\":\"DataValueScanned\""), TimeSpan.FromSeconds(30)))["args"][0]["DataValues"];

        [Fact]
        public async Task WebInstructionsReportTheSelectedTextOrTheirErrorAndScanningGoesOn()
        {
            using (var hub = new HubStandIn())
            {
                var engine = await RunningEngine.StartEngine(hub, RunningEngine.NewConfigFile(
                    "Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\nSnmpTimeout: 1000\nSnmpRetries: 0\n"), new TaskCompletionSource<ExitCode>());
                try
                {
                    hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
                    hub.Send("UpdateConfig [{\"ScanRange\":{\"Hosts\":[\"127.0.0.1\"],\"Interval\":\"00:30:00\"},\"MeterInterval\":\"00:00:02\"}]");
                    hub.WaitFor(line => line.Contains("\"method\":\"FoundDevice\"") && line.Contains("127.0.0.1:161"), TimeSpan.FromSeconds(30));
                    hub.Send("DeviceScanInstructions [{\"Key\":\"127.0.0.1:161\",\"ServerDeviceId\":\"d1\",\"Scan\":[" +
                        "{\"Id\":\"web;%2Finfo%2Fsupplies.html;p\",\"Interval\":\"Standard\"}," +
                        "{\"Id\":\"web;%2Fstatus.html;#nosuchid\",\"Interval\":\"Standard\"}," +
                        "{\"Id\":\"web;%2Fnosuchpage.html;p\",\"Interval\":\"Standard\"}]}]");

                    var values = DataValues(hub).ToDictionary(x => (string)x["Id"], x => x["Values"].Single());
                    Assert.Equal(new[] { "web;%2Finfo%2Fsupplies.html;p", "string", "Black Toner: 80%" },
                        new[] { (string)values["web;%2Finfo%2Fsupplies.html;p"]["Id"], (string)values["web;%2Finfo%2Fsupplies.html;p"]["DataType"], (string)values["web;%2Finfo%2Fsupplies.html;p"]["Data"] });
                    Assert.Equal("SnmpError", (string)values["web;%2Fstatus.html;#nosuchid"]["DataType"]);
                    Assert.Contains("#nosuchid matches nothing in http://127.0.0.1/status.html", (string)values["web;%2Fstatus.html;#nosuchid"]["Data"]);
                    Assert.Equal("SnmpError", (string)values["web;%2Fnosuchpage.html;p"]["DataType"]);
                    Assert.Contains("404", (string)values["web;%2Fnosuchpage.html;p"]["Data"]);
                    Assert.Equal(3, DataValues(hub).Count());
                }
                finally
                {
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }
    }
}

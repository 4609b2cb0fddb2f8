using System;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEXEdgeEngine.Tests;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>The real engine against the hub stand-in and the snmpd stand-in: discovery, scheduled scans, disconnect and removal after the grace period.</summary>
    [Collection("snmpd")]
    public class DiscoveryEngineTests
    {
        public DiscoveryEngineTests(SnmpStandIn snmpd) { }

        private static JObject WaitFor(HubStandIn hub, string method) =>
            JObject.Parse(hub.WaitFor(line => line.Contains($"\"method\":\"{method}\""), TimeSpan.FromSeconds(30)));

        [Fact]
        public async Task EngineFindsScansAndDropsTheDevice()
        {
            using (var hub = new HubStandIn())
            {
                var engine = await RunningEngine.StartEngine(hub, RunningEngine.NewConfigFile(
                    "Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\n" +
                    "SnmpTimeout: 1000\nSnmpRetries: 0\nDisconnectedDeviceGracePeriod: 4000\n"), new TaskCompletionSource<ExitCode>());
                try
                {
                    hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
                    hub.Send("UpdateConfig [{\"ScanRange\":{\"Hosts\":[\"127.0.0.1\"],\"Interval\":\"00:30:00\"},\"MeterInterval\":\"00:00:02\"}]");
                    Assert.Equal("127.0.0.1:161", (string)WaitFor(hub, "FoundDevice")["args"][0]["Key"]);

                    hub.Send("DeviceScanInstructions [{\"Key\":\"127.0.0.1:161\",\"ServerDeviceId\":\"d1\",\"Scan\":[{\"Id\":\"snmp;1.3.6.1.2.1.1.5.0\",\"Interval\":\"Standard\"}]}]");
                    Assert.Equal("NPI0EDGE01", (string)WaitFor(hub, "DataValueScanned")["args"][0]["DataValues"][0]["Values"][0]["Data"]);
                    Assert.Equal("d1", (string)WaitFor(hub, "DataValueScanned")["args"][0]["ServerDeviceId"]);

                    hub.Send("DiscoverSingle [\"127.0.0.1\",[{\"Id\":\"snmp;1.3.6.1.2.1.43.5.1.1.17.1\"}]]");
                    Assert.Equal("CNBCB12345", (string)WaitFor(hub, "MdsRequestedScanDeviceResult")["args"][0]["Snmp"]["AdditionalData"]["snmp;1.3.6.1.2.1.43.5.1.1.17.1"]);

                    SnmpStandIn.Run("stop");
                    var disconnected = WaitFor(hub, "DeviceConnectionUpdated");
                    Assert.Equal("d1", (string)disconnected["args"][0]);
                    var removed = WaitFor(hub, "DeviceRemoved");
                    Assert.Equal("127.0.0.1:161", (string)removed["args"][0]["Key"]);
                    Assert.InRange((DateTime)removed["time"] - (DateTime)disconnected["time"], TimeSpan.FromSeconds(3.5), TimeSpan.FromSeconds(30));
                }
                finally
                {
                    SnmpStandIn.Run("start");
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }
    }
}

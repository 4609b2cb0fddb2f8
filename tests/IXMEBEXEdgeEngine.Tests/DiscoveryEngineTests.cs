using System;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Configuration;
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

                    hub.Send("DiscoverSingle [\"127.0.0.1\",[{\"Id\":\"snmp;1.3.6.1.2.1.43.5.1.1.17.1\"},{\"Id\":\"snmpindex;1.3.6.1.4.1.9999\"}]]");
                    var additional = WaitFor(hub, "MdsRequestedScanDeviceResult")["args"][0]["Snmp"]["AdditionalData"];
                    Assert.Equal("CNBCB12345", (string)additional["snmp;1.3.6.1.2.1.43.5.1.1.17.1"]);
                    Assert.Equal(JTokenType.Null, additional["snmpindex;1.3.6.1.4.1.9999"].Type);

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

        /// <summary>snmpget -v3 authPriv as the SHA/AES user of stubs/snmpd/snmpd.conf.</summary>
        private static string SnmpGetV3(string oid)
        {
            using (var process = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("snmpget",
                       $"-v3 -l authPriv -u printer-sha -a SHA -A ixmebex-auth-sha -x AES -X ixmebex-priv-aes -Oqv 127.0.0.1 {oid}")
                       { UseShellExecute = false, RedirectStandardOutput = true }))
                return process.StandardOutput.ReadToEnd().Trim().Trim('"');
        }

        /// <summary>A scan range whose credential sets are a v3 user with a wrong password, then the right one: the first gets the agent's wrong-digest report, the second finds the device.</summary>
        [Fact]
        public async Task EngineFindsTheDeviceOverSnmpV3AfterAWrongPassword()
        {
            using (var hub = new HubStandIn())
            {
                var port = StandIn.FreePort();
                var configFile = RunningEngine.NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\nSnmpTimeout: 1000\nSnmpRetries: 0\nTrace: true\n");
                var engine = await RunningEngine.StartEngine(configFile, new IxmebexConfig
                    { ForceServer = hub.Url, AllowUnsecureHubConnections = true, LocalWebPort = port.ToString() }, new TaskCompletionSource<ExitCode>());
                try
                {
                    hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
                    const string user = "\"Version\":\"V3\",\"Username\":\"printer-sha\",\"AuthMode\":\"SHA\",\"PrivMode\":\"AES\",\"PrivPassword\":\"ixmebex-priv-aes\"";
                    hub.Send("UpdateConfig [{\"ScanRange\":{\"Hosts\":[\"127.0.0.1\"],\"Interval\":\"00:30:00\",\"SnmpProperties\":[" +
                             "{" + user + ",\"AuthPassword\":\"wrong-password\"},{" + user + ",\"AuthPassword\":\"ixmebex-auth-sha\"}]}}]");
                    Assert.Equal("127.0.0.1:161", (string)WaitFor(hub, "FoundDevice")["args"][0]["Key"]);
                    RunningEngine.WaitForLog(configFile, "Incorrect password, digest or key (usmStatsWrongDigests)", TimeSpan.FromSeconds(5));

                    JToken device;
                    using (var client = new System.Net.WebClient())
                    {
                        client.Headers.Add("Accept", "application/json");
                        device = JToken.Parse(client.DownloadString($"http://127.0.0.1:{port}/devices/127.0.0.1:161"));
                    }
                    Assert.Equal("V3:printer-sha::SHA:AES", (string)device["SnmpProfile"]);
                    Assert.Equal(SnmpGetV3("1.3.6.1.2.1.1.5.0"), (string)device["DiscoveryInfo"]["SysName"]);
                    Assert.Equal(SnmpGetV3("1.3.6.1.2.1.1.1.0"), (string)device["DiscoveryInfo"]["SysDescr"]);
                }
                finally
                {
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }
    }
}

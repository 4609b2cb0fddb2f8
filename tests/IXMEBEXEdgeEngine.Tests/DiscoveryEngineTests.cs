using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>The real engine against the hub stand-in (stubs/HubServer) and the snmpd stand-in.</summary>
    [Collection("snmpd")]
    public class DiscoveryEngineTests : IDisposable
    {
        private readonly Process _hub;
        private readonly BlockingCollection<JObject> _calls = new BlockingCollection<JObject>();
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "ixmebex-engine-" + Guid.NewGuid().ToString("N"));

        public DiscoveryEngineTests(SnmpStandIn snmpd)
        {
            Directory.CreateDirectory(_dir);
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            _hub = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(Path.GetDirectoryName(typeof(DiscoveryEngineTests).Assembly.Location), "HubServer.exe")}\" {Port} \"{_dir}\"")
            { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true });
            _hub.OutputDataReceived += (s, e) => { if (e.Data?.StartsWith("{") == true) _calls.Add(JObject.Parse(e.Data)); };
            _hub.ErrorDataReceived += (s, e) => { };
            _hub.BeginOutputReadLine();
            _hub.BeginErrorReadLine();
        }

        private int Port { get; }

        public void Dispose()
        {
            _hub.Kill();
            _hub.Dispose();
        }

        private JObject WaitFor(string method, int seconds = 30)
        {
            var until = DateTime.UtcNow.AddSeconds(seconds);
            while (_calls.TryTake(out var call, until - DateTime.UtcNow > TimeSpan.Zero ? until - DateTime.UtcNow : TimeSpan.Zero))
                if ((string)call["method"] == method)
                    return call;
            throw new TimeoutException($"the hub got no {method}");
        }

        private void Send(string method, object args) => _hub.StandardInput.WriteLine(method + " " + JArray.FromObject(args).ToString(Newtonsoft.Json.Formatting.None));

        [Fact]
        public async Task EngineFindsScansAndDropsTheDevice()
        {
            var config = Path.Combine(_dir, "ixmebex.hjson");
            File.WriteAllText(config, $"{{\n  ForceServer: http://127.0.0.1:{Port}/\n  AllowUnsecureHubConnections: true\n  Pin: {Guid.NewGuid()}\n  LocalWebPort: off\n" +
                                      "  SnmpTimeout: 1000\n  SnmpRetries: 0\n  DisconnectedDeviceGracePeriod: 2000\n  AutoUpdateUrl: http://127.0.0.1:1/latest.json\n  RegistrationServer: 127.0.0.1:1\n}\n");
            var engine = await EdgeEngine.StartAsync(HostPlatformFactory.GetHostPlatform(), config, new IxmebexConfig());
            engine.EnvironmentExitAction = _ => { };
            try
            {
                WaitFor("Handshake");
                Send("UpdateConfig", new object[] { new { ScanRange = new { Hosts = new[] { "127.0.0.1" }, Interval = "00:30:00" }, MeterInterval = "00:00:02" } });
                Assert.Equal("127.0.0.1:161", (string)WaitFor("FoundDevice")["args"][0]["Key"]);

                Send("DeviceScanInstructions", new object[] { new { Key = "127.0.0.1:161", ServerDeviceId = "d1", Scan = new[] { new { Id = "snmp;1.3.6.1.2.1.1.5.0", Interval = "Standard" } } } });
                Assert.Equal("NPI0EDGE01", (string)WaitFor("DataValueScanned")["args"][0]["DataValues"][0]["Values"][0]["Data"]);
                Assert.Equal("d1", (string)WaitFor("DataValueScanned")["args"][0]["ServerDeviceId"]);

                SnmpStandIn.Run("stop");
                Assert.Equal("d1", (string)WaitFor("DeviceConnectionUpdated")["args"][0]);
                Assert.Equal("127.0.0.1:161", (string)WaitFor("DeviceRemoved")["args"][0]["Key"]);
            }
            finally
            {
                SnmpStandIn.Run("start");
                engine.EndProcess(new Models.EngineShutdown("test done", Models.ExitCode.Success, TimeSpan.FromSeconds(1)));
            }
        }
    }
}

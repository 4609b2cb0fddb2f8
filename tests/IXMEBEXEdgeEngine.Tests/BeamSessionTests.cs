using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Tests;
using Newtonsoft.Json.Linq;
using RemoteDeviceAdminRelay;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>
    /// The relay stand-in, a printer's web page on 127.0.0.1, the hub stand-in and an engine with its web interface on
    /// that has discovered the printer (snmpd on 127.0.0.1).
    /// </summary>
    public sealed class BeamEngine : IDisposable
    {
        public const string PrinterPage = "<html><body>printer NPI0EDGE01</body></html>";
        private readonly HttpListener _printer = new HttpListener();
        private readonly TaskCompletionSource<ExitCode> _exited = new TaskCompletionSource<ExitCode>();

        public BeamEngine()
        {
            SnmpStandIn.Run("start");
            Relay = new Relay(StandIn.FreePort(), TimeSpan.FromSeconds(10));
            Relay.Start();
            PrinterUrl = $"http://127.0.0.1:{StandIn.FreePort()}/";
            _printer.Prefixes.Add(PrinterUrl);
            _printer.Start();
            Task.Run(ServePrinter);

            Hub = new HubStandIn();
            var options = new IxmebexConfig { ForceServer = Hub.Url, AllowUnsecureHubConnections = true, LocalWebPort = "auto" };
            ConfigFile = RunningEngine.NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\nSnmpTimeout: 1000\nSnmpRetries: 0\n");
            Engine = RunningEngine.StartEngine(ConfigFile, options, _exited).Result;
            Hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
            Hub.Send("UpdateConfig [{\"ScanRange\":{\"Hosts\":[\"127.0.0.1\"],\"Interval\":\"00:30:00\"}}]");
            Hub.WaitFor(line => line.Contains("\"method\":\"FoundDevice\""), TimeSpan.FromSeconds(60));
        }

        public Relay Relay { get; }
        public string PrinterUrl { get; }
        public HubStandIn Hub { get; }
        public EdgeEngine Engine { get; }
        public string ConfigFile { get; }
        public Task<ExitCode> Exited => _exited.Task;

        private async Task ServePrinter()
        {
            while (_printer.IsListening)
            {
                var ctx = await _printer.GetContextAsync();
                var body = Encoding.UTF8.GetBytes(PrinterPage);
                ctx.Response.ContentType = "text/html";
                ctx.Response.OutputStream.Write(body, 0, body.Length);
                ctx.Response.Close();
            }
        }

        /// <summary>Sends a session request and waits for the hub stand-in to hear the session reach <paramref name="state"/>.</summary>
        public JToken Session(string method, string request, string requestId, BeamConnectionState state) => Session(Hub, Relay.Url, method, request, requestId, state);

        public static JToken Session(HubStandIn hub, Uri relay, string method, string request, string requestId, BeamConnectionState state)
        {
            hub.Send($"{method} [{{\"RequestId\":\"{requestId}\",\"RDAServer\":\"{relay}\",{request}}}]");
            return JObject.Parse(hub.WaitFor(line => line.Contains("\"method\":\"RemoteDeviceAdminStatus\"") && line.Contains(requestId)
                && (int)JObject.Parse(line)["args"][0]["State"] == (int)state, TimeSpan.FromSeconds(60)))["args"][0];
        }

        public void Dispose()
        {
            Engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
            Hub.Dispose();
            Relay.Dispose();
            _printer.Close();
        }
    }

    /// <summary>BeamSessionController in the engine: sessions the hub asks for, relayed by the relay stand-in.</summary>
    [Collection("snmpd")]
    public class BeamSessionTests : IClassFixture<BeamEngine>
    {
        private readonly BeamEngine _beam;
        private readonly HttpClient _browser = new HttpClient();

        public BeamSessionTests(BeamEngine beam, SnmpStandIn snmpd) => _beam = beam;

        [Fact]
        public async Task RemoteWebUiServesTheEnginesWebInterface()
        {
            var status = _beam.Session("RemoteWebUi", "\"SessionLimit\":60", "webui1", BeamConnectionState.Connected);
            _browser.DefaultRequestHeaders.Accept.ParseAdd("application/json");
            var page = JObject.Parse(await _browser.GetStringAsync(new Uri(new Uri((string)status["PublicUrl"]), "/")));
            Assert.Equal("5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", (string)page["Pin"]);
        }

        [Fact]
        public async Task RemoteDeviceAdminServesTheDiscoveredPrintersPage()
        {
            var status = _beam.Session("RemoteDeviceAdmin", $"\"IpOrHost\":\"{_beam.PrinterUrl}\"", "rda1", BeamConnectionState.Connected);
            Assert.Equal(_beam.PrinterUrl, (string)status["Target"]);
            Assert.Equal(BeamEngine.PrinterPage, await _browser.GetStringAsync(new Uri(new Uri((string)status["PublicUrl"]), "/")));
        }

        [Fact]
        public void TargetThatIsNoDiscoveredDeviceIsDenied()
        {
            var status = _beam.Session("RemoteDeviceAdmin", "\"IpOrHost\":\"127.0.0.2\"", "rda2", BeamConnectionState.PermissionDenied);
            Assert.Contains("not in the list of discovered devices", (string)status["ErrorMessage"]);
        }

        [Fact]
        public void RelayThatDoesNotAnswerFailsTheSession()
        {
            var status = BeamEngine.Session(_beam.Hub, new Uri("http://127.0.0.1:1/"), "RemoteDeviceAdmin", $"\"IpOrHost\":\"{_beam.PrinterUrl}\"", "rda4", BeamConnectionState.ErrorGeneral);
            Assert.NotEmpty((string)status["ErrorMessage"]);
        }
    }

    /// <summary>A session that ends while the hub is down: its status has no hub to go to, and the engine runs on.</summary>
    [Collection("snmpd")]
    public class BeamSessionHubDownTests : IClassFixture<BeamEngine>
    {
        private readonly BeamEngine _beam;

        public BeamSessionHubDownTests(BeamEngine beam, SnmpStandIn snmpd) => _beam = beam;

        [Fact]
        public void SessionEndingWhileTheHubIsDownLeavesTheEngineRunning()
        {
            _beam.Session("RemoteWebUi", "\"SessionLimit\":40", "webui2", BeamConnectionState.Connected);
            _beam.Hub.Dispose();
            // the hub client gives up after its 30 s reconnect timeout, then the session reaches its limit and its task ends
            var log = RunningEngine.WaitForLog(_beam.ConfigFile, "Task RemoteWebUi-webui2 has ended", TimeSpan.FromSeconds(70));
            Assert.InRange(log.IndexOf("Couldn't reconnect within the configured timeout"), 0, log.IndexOf("Remote Device Link session ended: SessionLimit"));
            Assert.Contains("Task RemoteWebUi-webui2 has ended with status RanToCompletion", log);
            Assert.False(_beam.Exited.IsCompleted, "the engine ended");
        }
    }

    /// <summary>BeamSessionController on a bus of its own: an engine whose web interface is off has no web UI to relay.</summary>
    public class BeamSessionWebUiOffTests
    {
        [Fact]
        public async Task RemoteWebUiWithTheWebInterfaceOffIsLocalUnavailable()
        {
            var bus = new MessageBus();
            var config = new EffectiveIxmebexConfig(new IxmebexConfig(), DefaultIxmebexConfig.Default);
            var controller = new BeamSessionController(new ApplicationExitingToken(), bus, config, new GlobalStatus(), new DeviceRepository(), new LocalDnsClient(config));
            var published = new TaskCompletionSource<BeamSessionStatus>();
            bus.Subscribe<BeamSessionStatus>(status => published.TrySetResult(status));
            await bus.Publish(new RemoteWebUiSession { RDAServer = "http://127.0.0.1:1/" });
            var result = await published.Task;
            Assert.Equal(BeamConnectionState.ErrorLocalUnavailable, result.State);
            controller.Dispose();
        }
    }
}

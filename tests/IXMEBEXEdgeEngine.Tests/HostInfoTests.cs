using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using Newtonsoft.Json.Linq;
using NLog;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>Runs stubs/HpConnector on the connector's own port, localhost:12350.</summary>
    public sealed class HpConnectorStandIn : StandIn
    {
        public HpConnectorStandIn() : base("HpConnector/bin/Debug/HpConnector.exe", "12350", "listening") { }
    }

    /// <summary>A <see cref="RunningEngine"/> and the host info its hub stand-in heard once it connected.</summary>
    public sealed class HostInfoEngine : IDisposable
    {
        public HostInfoEngine()
        {
            Running = new RunningEngine();
            var heard = new Dictionary<string, JToken>();
            Running.Hub.WaitFor(line =>
            {
                var method = line.StartsWith("{") ? (string)JObject.Parse(line)["method"] : null;
                if (method == "NetworkInfo" || method == "InstalledManagedSoftwareUpdated")
                    heard[method] = JObject.Parse(line)["args"];
                return heard.Count == 2;
            }, TimeSpan.FromSeconds(60));
            HeardOnConnect = heard;
        }

        public RunningEngine Running { get; }
        public IReadOnlyDictionary<string, JToken> HeardOnConnect { get; }

        public void Dispose() => Running.Dispose();
    }

    /// <summary>The engine tells the hub stand-in about its host and answers its uninstall and HP SDS requests.</summary>
    public class HostInfoHubTests : IClassFixture<HostInfoEngine>
    {
        private readonly HostInfoEngine _engine;
        private readonly HubStandIn _hub;

        public HostInfoHubTests(HostInfoEngine engine)
        {
            _engine = engine;
            _hub = engine.Running.Hub;
        }

        private static JToken Args(HubStandIn hub, string method) =>
            JObject.Parse(hub.WaitFor(line => line.Contains($"\"method\":\"{method}\""), TimeSpan.FromSeconds(30)))["args"];

        [Fact]
        public void SendsNetworkInfoAndManagedSoftwareOnConnect()
        {
            Assert.NotEmpty(_engine.HeardOnConnect["NetworkInfo"][0]);
            Assert.Empty(_engine.HeardOnConnect["InstalledManagedSoftwareUpdated"][0]);
        }

        [Fact]
        public void AnswersUninstallManagedSoftwareWithTheResult()
        {
            _hub.Send("UninstallManagedSoftware [{\"Software\":\"HP Jam\",\"Version\":\"1.0\",\"Context\":\"c1\"}]");
            var result = Args(_hub, "RequestedUninstallResult")[0];
            Assert.Equal("HP Jam", (string)result["SoftwareName"]);
            Assert.Equal("c1", (string)result["Context"]);
            Assert.Equal((int)UninstallRequestResultCode.Failed, (int)result["RequestResult"]);
            Assert.Contains("not implemented", (string)result["RequestResultMessage"]);
        }

        [Fact]
        public void InstallHpSdsRegistersAndSendsTheConnectorsState()
        {
            using (new HpConnectorStandIn())
            {
                _hub.Send($"InstallHpSds [{{\"RegistrationKey\":\"{Guid.NewGuid()}\"}}]");
                var status = Args(_hub, "UpdateHpJamStatus")[0];
                Assert.Equal((int)HpJamcInstallStatus.Installed, (int)status["InstallStatus"]);
                Assert.Equal("Running", (string)status["State"]["State"]);
                Assert.True((bool)status["State"]["Registered"]);
            }
        }

        [Fact]
        public void UninstallHpSdsLeavesTheConnector()
        {
            using (new HpConnectorStandIn())
            {
                _hub.Send($"InstallHpSds [{{\"RegistrationKey\":\"{Guid.NewGuid()}\"}}]");
                Args(_hub, "UpdateHpJamStatus");
                _hub.Send("UninstallHpSds []");
                var status = Args(_hub, "UpdateHpJamStatus")[0];
                Assert.Equal((int)HpJamcInstallStatus.NotInstalled, (int)status["InstallStatus"]);
                Assert.Equal("Running", (string)status["State"]["State"]);
            }
        }
    }

    /// <summary>HpJamcController's status rules, on a bus of its own.</summary>
    public class HpJamcStatusTests : IDisposable
    {
        private readonly MessageBus _bus = new MessageBus();
        private readonly ApplicationExitingToken _exiting = new ApplicationExitingToken();
        private readonly IIxmebexConfigFile _file;
        private readonly TaskCompletionSource<HpJamcStatus> _published = new TaskCompletionSource<HpJamcStatus>();

        public HpJamcStatusTests()
        {
            var platform = HostPlatformFactory.GetHostPlatform();
            _file = IxmebexConfigFile.LoadOrCreate(LogManager.GetLogger("Test"), platform, RunningEngine.NewConfigFile("")).Result;
            new HpJamcController(_exiting, _bus, _file, platform, null);
            _bus.Subscribe<HpJamcStatus>(status => _published.TrySetResult(status));
        }

        public void Dispose()
        {
            _exiting.Signal();
            _file.Dispose();
        }

        [Fact]
        public async Task ConnectorNotRunningLeavesItNotInstalledWithoutState()
        {
            await _bus.Publish(new HpJamcRegistrationRequest { RegistrationKey = Guid.NewGuid().ToString() });
            var status = await _published.Task;
            Assert.Equal(HpJamcInstallStatus.NotInstalled, status.InstallStatus);
            Assert.Null(status.State);
            Assert.Null(_file.JamcApiKey);
        }

        [Fact]
        public async Task UsedRegistrationKeyKeepsTheStatusItHad()
        {
            using (new HpConnectorStandIn())
            {
                var key = Guid.NewGuid().ToString();
                var first = new TaskCompletionSource<HpJamcStatus>();
                using (_bus.Subscribe<HpJamcStatus>(status => first.TrySetResult(status)))
                {
                    await _bus.Publish(new HpJamcRegistrationRequest { RegistrationKey = key });
                    await first.Task;
                }
                var apiKey = _file.JamcApiKey;
                var again = new TaskCompletionSource<HpJamcStatus>();
                using (_bus.Subscribe<HpJamcStatus>(status => again.TrySetResult(status)))
                {
                    await _bus.Publish(new HpJamcRegistrationRequest { RegistrationKey = key });
                    Assert.Equal(HpJamcInstallStatus.Installed, (await again.Task).InstallStatus);
                }
                Assert.Equal(apiKey, _file.JamcApiKey);
            }
        }
    }
}

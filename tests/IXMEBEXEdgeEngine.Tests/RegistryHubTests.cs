using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using RegistryDns;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    // Without a forced server the engine learns the hub's activation URL from the registry stand-in and connects to the hub stand-in.
    public class RegistryHubTests : IDisposable
    {
        readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "registry-hub-" + Guid.NewGuid().ToString("N"))).FullName;
        readonly int _hubPort = RegistryTests.FreeUdpPort();
        readonly int _registryPort = RegistryTests.FreeUdpPort();
        readonly ApplicationExitingToken _exiting = new ApplicationExitingToken();
        readonly Process _hub;
        readonly RegistryDnsServer _registry;

        public RegistryHubTests()
        {
            var exe = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "HubServer.exe");
            _hub = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\" {_hubPort} \"{Path.Combine(_dir, "uploads")}\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
            });
            _hub.ErrorDataReceived += (s, e) => { };
            _hub.BeginErrorReadLine();
            _hub.BeginOutputReadLine();
            _registry = RegistryTests.StartRegistry(_dir, _registryPort, $"activate=http://127.0.0.1:{_hubPort}/", $"hub=http://127.0.0.1:{_hubPort}/");
        }

        public void Dispose()
        {
            _exiting.Signal();
            _registry.Dispose();
            _hub.Kill();
            _hub.WaitForExit(5000);
            Directory.Delete(_dir, true);
        }

        [Fact]
        public async Task EngineConnectsToTheHubTheRegistryNames()
        {
            var platform = HostPlatformFactory.GetHostPlatform(HostPlatformFactory.HostPlatformType.Systemd);
            using (var file = await IxmebexConfigFile.LoadOrCreate(LogManager.GetLogger("Test"), platform, Path.Combine(_dir, "ixmebex.conf")))
            {
                await file.Modify(c => c.Pin = "1234");
                var options = new IxmebexConfig { RegistrationServer = $"127.0.0.1:{_registryPort}", AllowUnsecureHubConnections = true };
                var config = new EffectiveIxmebexConfig(options, file, DefaultIxmebexConfig.Default);
                var bus = new MessageBus();
                var globalStatus = new GlobalStatus();
                var registry = new RegistryController(_exiting, bus, config, new IxmebexDnsProtocol(config, bus), globalStatus, new LocalDnsClient(config));
                var hub = new IxmebexHubConnectionController(_exiting, config, file, new IxmebexHostInfo { IXMEBEXEngineVersion = EdgeEngine.Version.ToString(), Environment = platform.GetEnvironmentInfo() }, bus, WebClientFactory.CreateProxy(config),
                    globalStatus, new IxmebexHubConnectionFactory(), new SignalRHubConnectionFactory(), new ReconnectIntervalsFactory());

                await registry.PublishDnsServers(null);
                await registry.RegistryRunOnce();
                for (var i = 0; i < 20 && hub.Connection == null; i++)
                    if ((await hub.HubConnectionRunOnce()) > TimeSpan.Zero && hub.Connection == null)
                        await Task.Delay(250);

                Assert.NotNull(hub.Connection);
                Assert.StartsWith($"http://127.0.0.1:{_hubPort}/dcahub", hub.Connection.Url.Hub.ToString());
                await hub.Connection.Disconnect(DisconnectReasonCode.EdgeStopping);
            }
        }
    }
}

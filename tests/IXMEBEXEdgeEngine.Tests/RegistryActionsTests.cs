using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using RegistryDns;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    // The registry's actions carried out by RegistryController + RegistryActionsController, created as EdgeEngine creates
    // them on a config file of their own, against the DNS registry stand-in; a "restart" is a second engine on the same file.
    public class RegistryActionsTests : IDisposable
    {
        readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "registry-actions-" + Guid.NewGuid().ToString("N"))).FullName;
        readonly int _port = StandIn.FreePort();
        readonly RestartRecorder _platform = new RestartRecorder();
        RegistryDnsServer _registry;

        string ConfigPath => Path.Combine(_dir, "ixmebex.conf");

        class RestartRecorder : LinuxSystemdHostPlatform
        {
            public RestartRecorder() : base(LogManager.GetLogger("Test")) { }

            public TaskCompletionSource<bool> Restarted { get; } = new TaskCompletionSource<bool>();

            public override ExitCode RestartService(int processTimeout = 120000)
            {
                Restarted.TrySetResult(true);
                return ExitCode.Success;
            }
        }

        class Engine : IDisposable
        {
            readonly ApplicationExitingToken _exiting = new ApplicationExitingToken();
            readonly IIxmebexConfigFile _file;

            Engine(IIxmebexConfigFile file) => _file = file;

            public static async Task<Engine> Start(RestartRecorder platform, string configPath, int port)
            {
                var file = await IxmebexConfigFile.LoadOrCreate(LogManager.GetLogger("Test"), platform, configPath);
                var config = new EffectiveIxmebexConfig(new IxmebexConfig { RegistrationServer = $"127.0.0.1:{port}" }, file, DefaultIxmebexConfig.Default);
                var bus = new MessageBus();
                var engine = new Engine(file);
                var protocol = new IxmebexDnsProtocol(config, bus);
                var globalStatus = new GlobalStatus { BackgroundTasksStarted = true };
                await new RegistryController(engine._exiting, bus, config, protocol, globalStatus, new LocalDnsClient(config)).Start();
                await new RegistryActionsController(engine._exiting, bus, protocol, platform, file, globalStatus).Start();
                return engine;
            }

            public void Dispose()
            {
                _exiting.Signal();
                _file.Dispose();
            }
        }

        async Task WriteConfig(Action<HjsonConfig.WritableHjsonConfigWrapper> modify)
        {
            using (var file = await IxmebexConfigFile.LoadOrCreate(LogManager.GetLogger("Test"), _platform, ConfigPath))
                await file.Modify(modify);
        }

        string[] StatusesOf(string actionId) => _registry.Statuses.Where(x => x.Item2 == actionId).Select(x => x.Item3).ToArray();

        public void Dispose()
        {
            _registry?.Dispose();
            Directory.Delete(_dir, true);
        }

        [Fact]
        public async Task RestartActionRestartsTheServiceAndReportsCompletionAfterwards()
        {
            _registry = RegistryTests.StartRegistry(_dir, _port, "action=5:Restart");
            using (await Engine.Start(_platform, ConfigPath, _port))
            {
                Assert.True(await Task.WhenAny(_platform.Restarted.Task, Task.Delay(10000)) == _platform.Restarted.Task);
                Assert.Contains("Restart[5].RestartPending", File.ReadAllText(ConfigPath));
            }
            Assert.Equal(new[] { "Acknowledged" }, StatusesOf("5"));

            using (await Engine.Start(_platform, ConfigPath, _port))
                StandIn.Until(() => StatusesOf("5").Length == 2, TimeSpan.FromSeconds(10), "the completed restart");
            Assert.Equal(new[] { "Acknowledged", "Completed" }, StatusesOf("5"));
            Assert.DoesNotContain("Restart[5]", File.ReadAllText(ConfigPath));
        }

        [Fact]
        public async Task FactoryResetRewritesTheConfigFromTheTemplateKeepingIdentity()
        {
            await WriteConfig(c =>
            {
                c.Debug = true;
                c.LocalWebPort = "4321";
                c.ProxyServer = "http://127.0.0.1:3128";
                c.RegistrationServer = "reg.test";
            });
            var before = new HjsonConfig(File.ReadAllText(ConfigPath));
            _registry = RegistryTests.StartRegistry(_dir, _port, "action=6:FactoryReset");

            using (await Engine.Start(_platform, ConfigPath, _port))
                Assert.True(await Task.WhenAny(_platform.Restarted.Task, Task.Delay(10000)) == _platform.Restarted.Task);

            var after = new HjsonConfig(File.ReadAllText(ConfigPath));
            Assert.Equal(before.EdgeId, after.EdgeId);
            Assert.Equal(before.Seed, after.Seed);
            Assert.Equal("reg.test", after.RegistrationServer);
            Assert.Equal(false, after.Debug);
            Assert.Equal("31816", after.LocalWebPort);
            Assert.Null(after.ProxyServer);
            Assert.Equal("FactoryReset[6].RestartPending", after.RegistryPendingActions);
            Assert.Equal(new[] { "Acknowledged" }, StatusesOf("6"));
        }

        [Fact]
        public async Task PersistedActionsEndAsCompletedOrErrorAndAreReported()
        {
            await WriteConfig(c => c.RegistryPendingActions = "Restart[7].RestartPending, FactoryReset[8].InProgress; junk Reboot[9].Pending");
            _registry = RegistryTests.StartRegistry(_dir, _port);

            using (await Engine.Start(_platform, ConfigPath, _port))
                StandIn.Until(() => _registry.Statuses.Count == 2, TimeSpan.FromSeconds(10), "both statuses");
            Assert.Equal(new[] { "Completed" }, StatusesOf("7"));
            Assert.Equal(new[] { "Error" }, StatusesOf("8"));
            Assert.Empty(new HjsonConfig(File.ReadAllText(ConfigPath)).RegistryPendingActions ?? "");
        }
    }
}

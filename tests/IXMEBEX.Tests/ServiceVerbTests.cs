using System;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using IXMEBEX.Edge.Console;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using Xunit;

namespace IXMEBEX.Tests
{
    /// <summary>
    /// The service verbs through Program with the init-system stand-in on PATH. `install-service` stops at the environment check
    /// (as `run`, the installed service's command, does); `config --install-service` installs without it, as the installer does.
    /// </summary>
    public class ServiceVerbTests : Program, IDisposable
    {
        private readonly InitSystemStandIn _init = new InitSystemStandIn();
        private readonly string _configFile = Path.Combine(Path.GetTempPath(), "ixmebex-svc-" + Guid.NewGuid().ToString("N"), "ixmebex.config");
        private readonly LinuxSystemdHostPlatform _platform = new LinuxSystemdHostPlatform(LogManager.GetLogger("HostPlatform"));

        public ServiceVerbTests() => Directory.CreateDirectory(Path.GetDirectoryName(_configFile));

        private static Task<ExitCode> Run(params string[] args) => RunCommandLine(args);

        public void Dispose() => _init.Dispose();

        [Fact]
        public async Task ConfigInstallsAndStartsTheServiceAndUninstallRemovesItWithTheConfig()
        {
            Assert.Equal(ExitCode.Success, await Run("config", "-c", _configFile, "--set", $"{{RegistrationServer: \"127.0.0.1:{UpdateServerStandIn.FreePort()}\"}}",
                "--install-service", "--start-service", "--host-platform", "Systemd"));
            Assert.Contains($"ExecStart=/usr/bin/mono \"{Assembly.GetEntryAssembly().Location}\" run --config \"{_configFile}\"\n", File.ReadAllText(InitSystemStandIn.UnitFile));
            Assert.True(File.Exists(Path.Combine(_init.State, "dcapulse.enabled")));
            InitSystemStandIn.WaitUntil(() => File.Exists(_init.ServiceLog) && new FileInfo(_init.ServiceLog).Length > 0);

            Assert.Equal(ExitCode.Success, await Run("uninstall-service", "--remove-config", "-c", _configFile, "--host-platform", "Systemd"));
            Assert.False(File.Exists(InitSystemStandIn.UnitFile));
            Assert.False(File.Exists(Path.Combine(_init.State, "dcapulse.enabled")));
            Assert.False(File.Exists(_configFile));
            Assert.Single(Directory.GetFiles(Path.GetDirectoryName(_configFile), "ixmebex.config.*.bak"));
        }

        [Fact]
        public async Task StartAndStopServiceChangeTheStatusAndUninstallKeepsTheConfig()
        {
            Assert.Equal(ExitCode.Success, await Run("config", "-c", _configFile, "--set", "{Debug: false}"));
            _init.WriteLongRunningUnit();
            Assert.False(_platform.IsServiceInstalledAndRunning());

            Assert.Equal(ExitCode.Success, await Run("start-service", "--host-platform", "Systemd", "--timeout", "20000"));
            Assert.True(_platform.IsServiceInstalledAndRunning());

            Assert.Equal(ExitCode.Success, await Run("stop-service", "--host-platform", "Systemd"));
            Assert.False(_platform.IsServiceInstalledAndRunning());

            Assert.Equal(ExitCode.Success, await Run("uninstall-service", "-c", _configFile, "--host-platform", "Systemd"));
            Assert.False(File.Exists(InitSystemStandIn.UnitFile));
            Assert.True(File.Exists(_configFile));
        }

        [Fact]
        public async Task StartServiceWithoutAnInstalledUnitFails()
        {
            Assert.Equal(ExitCode.StartServiceFailed, await Run("start-service", "--host-platform", "Systemd"));
        }
    }
}

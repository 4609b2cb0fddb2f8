using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Console;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using Xunit;
using static IXMEBEX.Edge.Engine.AutoUpdateController;

namespace IXMEBEX.Tests
{
    /// <summary>
    /// `auto-update` through Program against the update server stand-in (its update.json: 9.9.9.1 production, 9.9.9.2 beta,
    /// 9.9.9.3 release; its installer.sh records that it ran) and the init-system stand-in. The running version is the
    /// entry assembly's (here the xunit console's 2.9.3.0: a local build by its revision 0).
    /// </summary>
    public class AutoUpdateTests : Program, IDisposable
    {
        private readonly InitSystemStandIn _init = new InitSystemStandIn();
        private readonly UpdateServerStandIn _server = new UpdateServerStandIn();
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "ixmebex-update-" + Guid.NewGuid().ToString("N"));

        public AutoUpdateTests() => Directory.CreateDirectory(_folder);

        private string ConfigFile => Path.Combine(_folder, "ixmebex.config");
        private string LogFile => Path.Combine(_folder, "console.log");
        private string[] InstallerLogs => Directory.GetFiles(Path.Combine(_folder, "logs"), "update-*.log");

        public void Dispose()
        {
            _server.Dispose();
            _init.Dispose();
        }

        private async Task<ExitCode> Config(string values)
            => await RunCommandLine(new[] { "config", "-c", ConfigFile, "--set", $"{{AutoUpdateUrl: \"{_server.UpdateUrl}\", {values}}}" });

        private Task<ExitCode> AutoUpdate(params string[] args)
            => RunCommandLine(new[] { "auto-update", "-c", ConfigFile, "--host-platform", "Systemd", "--log-file", LogFile }.Concat(args).ToArray());

        [Fact]
        public async Task CheckOnlyFindsTheNewerVersionOfTheChannelAndInstallsNothing()
        {
            Assert.Equal(ExitCode.Success, await Config("Debug: false"));
            Assert.Equal(ExitCode.Success, await AutoUpdate("--check-only", "--release-channel", "BetaProduction"));
            Assert.Contains("Update found. Current version is 2.9.3.0 but latest is 9.9.9.2 BetaProduction", File.ReadAllText(LogFile));
            Assert.Empty(InstallerLogs);
        }

        [Fact]
        public async Task PlainAutoUpdateRefusesALocalBuild()
        {
            Assert.Equal(ExitCode.Success, await Config("Debug: false"));
            Assert.Equal(ExitCode.Success, await AutoUpdate());
            Assert.Contains("AutoUpdate disabled for local development build (2.9.3.0)", File.ReadAllText(LogFile));
            Assert.Empty(InstallerLogs);
        }

        [Fact]
        public async Task ForcedUpdateRunsTheInstallerAndRestartsTheRunningService()
        {
            Assert.Equal(ExitCode.Success, await Config("Debug: false"));
            _init.WriteLongRunningUnit();
            Assert.Equal(ExitCode.Success, await RunCommandLine(new[] { "start-service", "--host-platform", "Systemd" }));
            var pid = _init.Pid;

            Assert.Equal(ExitCode.Success, await AutoUpdate("--force-update-url", _server.InstallerUrl));

            Assert.Contains($"installer ran: --config {ConfigFile}", File.ReadAllText(Assert.Single(InstallerLogs)));
            Assert.True(new LinuxSystemdHostPlatform(LogManager.GetLogger("HostPlatform")).IsServiceInstalledAndRunning());
            Assert.NotEqual(pid, _init.Pid);
        }

        [Fact]
        public async Task AVersionIsInstalledAtMostTwiceWithBuildNumberOnlyComparison()
        {
            Assert.Equal(ExitCode.Success, await Config("AutoUpdateCheckBuildNumberOnly: true, AutoUpdateInstalledVersions: \"9.9.9.3\""));

            Assert.Equal(ExitCode.Success, await AutoUpdate());
            Assert.Single(InstallerLogs);
            Assert.Equal("9.9.9.3,9.9.9.3", new HjsonConfig(File.ReadAllText(ConfigFile)).AutoUpdateInstalledVersions);

            Assert.Equal(ExitCode.Success, await AutoUpdate());
            Assert.Contains("Auto-upgrade to version 9.9.9.3 has already been attempted 2 time(s), not trying again", File.ReadAllText(LogFile));
            Assert.Single(InstallerLogs);
        }

        private const string UpdateJson = @"{
            production: { 'Linux-x86_64': { version: '1.2.3.4', url: 'prod.sh' }, Windows: { version: '1.9.0.1', url: 'win.msi' } },
            betaproduction: { 'Linux-x86_64': { version: '1.2.4.5', url: 'http://127.0.0.1:1/beta.sh' } },
            release: { 'Linux-x86_64': { version: '1.3.0.1', url: 'rel.sh' }, 'Linux-armv7l': { version: 'not a version', url: 'arm.sh' } } }";

        [Fact]
        public void TheUpdateJsonGivesTheNewestVersionUpToTheChannelForThePlatform()
        {
            var from = new Uri("http://127.0.0.1:1/ixmebex-pulse/latest.json");

            var production = ParseLatestAvailableVersion(UpdateJson, from, ReleaseChannel.Production, "Linux-x86_64");
            Assert.Equal(new Version(1, 2, 3, 4), production.Version);
            Assert.Equal("http://127.0.0.1:1/ixmebex-pulse/prod.sh", production.Url.ToString());

            Assert.Equal(new Version(1, 2, 4, 5), ParseLatestAvailableVersion(UpdateJson, from, ReleaseChannel.BetaProduction, "Linux-x86_64").Version);
            var release = ParseLatestAvailableVersion(UpdateJson, from, ReleaseChannel.Release, "Linux-x86_64");
            Assert.Equal(ReleaseChannel.Release, release.ReleaseChannel);
            Assert.Equal(new Version(1, 9, 0, 1), ParseLatestAvailableVersion(UpdateJson, from, ReleaseChannel.Release, "Windows").Version);
            Assert.Null(ParseLatestAvailableVersion(UpdateJson, from, ReleaseChannel.Release, "Linux-armv7l"));
            Assert.Null(ParseLatestAvailableVersion(UpdateJson, from, ReleaseChannel.Release, "MacOSX-x86_64"));
        }

        [Fact]
        public void VersionsCompareWholeOrByBuildNumberOnly()
        {
            var strict = new HjsonConfig("{}");
            var buildNumberOnly = new HjsonConfig("{AutoUpdateCheckBuildNumberOnly: true}");
            AvailableVersion Latest(string version) => new AvailableVersion { Version = Version.Parse(version) };
            var current = new Version(1, 2, 3, 40);

            Assert.Equal(CheckVersionResult.ShouldInstall, CheckVersionStatus(current, Latest("1.2.4.1"), strict));
            Assert.Equal(CheckVersionResult.UpToDate, CheckVersionStatus(current, Latest("1.2.3.40"), strict));
            Assert.Equal(CheckVersionResult.CurrentNewer, CheckVersionStatus(current, Latest("1.2.3.39"), strict));
            Assert.Equal(CheckVersionResult.NonReleaseBuild, CheckVersionStatus(current, Latest("1.3.0.0"), strict));
            Assert.Equal(CheckVersionResult.NonReleaseBuild, CheckVersionStatus(current, Latest("1.3.999.50"), strict));

            Assert.Equal(CheckVersionResult.CurrentNewer, CheckVersionStatus(current, Latest("1.2.4.1"), buildNumberOnly));
            Assert.Equal(CheckVersionResult.ShouldInstall, CheckVersionStatus(current, Latest("0.0.999.41"), buildNumberOnly));
        }
    }
}

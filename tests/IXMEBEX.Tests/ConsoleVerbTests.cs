using System;
using System.IO;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Console;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Exceptions;
using IXMEBEX.Edge.Engine.Models;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace IXMEBEX.Tests
{
    /// <summary>The verbs as `IXMEBEX.exe` runs them: through Program.RunCommandLine.</summary>
    public class ConsoleVerbTests : Program
    {
        private readonly string _configFile = Path.Combine(Path.GetTempPath(), "ixmebex-console-" + Guid.NewGuid().ToString("N"), "ixmebex.config");

        public ConsoleVerbTests()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(_configFile));
        }

        private static Task<ExitCode> Run(params string[] args) => RunCommandLine(args);

        private HjsonConfig Saved => new HjsonConfig(File.ReadAllText(_configFile));

        [Fact]
        public async Task HelpVersionAndUnknownVerbsGiveTheUsageCode()
        {
            Assert.Equal(ExitCode.Usage, await Run("--help"));
            Assert.Equal(ExitCode.Usage, await Run("--version"));
            Assert.Equal(ExitCode.Usage, await Run("no-such-verb"));
        }

        [Fact]
        public async Task HostinfoShowsTheConfigAndLogPaths()
        {
            Assert.Equal(ExitCode.Success, await Run("config", "--write-template-only", "-c", _configFile));
            Assert.Equal(ExitCode.Success, await Run("hostinfo", "--show-paths", "-c", _configFile));
        }

        [Fact]
        public async Task ConfigCreatesTheFileFromTheTemplateAndAppliesSetAndInstallerValues()
        {
            Assert.Equal(ExitCode.Success, await Run("config", "-c", _configFile, "--set", "{SnmpTimeout: 5000}",
                "--installer", "IXMEBEX_hub.example.test!ABCD1234_beta.exe"));

            var config = Saved;
            Assert.Equal(5000, config.SnmpTimeout);
            Assert.Equal("ABCD1234", config.Pin);
            Assert.Equal("https://hub.example.test/", config.Server);
            Assert.Equal(ReleaseChannel.BetaProduction, config.AutoUpdateReleaseChannel);
            Assert.False(string.IsNullOrEmpty(config.Seed));
            Assert.False(string.IsNullOrEmpty(config.EdgeId));
            Assert.Contains("// Activation PIN", File.ReadAllText(_configFile));
        }

        [Fact]
        public async Task ConfigRefusesAnEdgeIdOfAnotherMachine()
        {
            Assert.Equal(ExitCode.Success, await Run("config", "-c", _configFile, "--set", "{Debug: false}"));
            File.WriteAllText(_configFile, File.ReadAllText(_configFile).Replace(Saved.EdgeId, (Saved.EdgeId[0] == 'X' ? "Y" : "X") + Saved.EdgeId.Substring(1)));

            var error = await Assert.ThrowsAsync<EdgeIdMismatchException>(() => Run("config", "-c", _configFile));
            Assert.Equal(ExitCode.ConfigFileEdgeIdMismatch, error.ExitCode);
        }

        [Fact]
        public async Task SetPinWritesPinAndServerOrSaysThereAreNone()
        {
            Assert.Equal(ExitCode.Success, await Run("set-pin", "sample.serverurl.com! SAMPLEPIN1234", "-c", _configFile));
            Assert.Equal("SAMPLEPIN1234", Saved.Pin);
            Assert.Equal("https://sample.serverurl.com/", Saved.Server);

            Assert.Equal(ExitCode.SetPinNoMetadata, await Run("set-pin", "nothing here", "-c", _configFile));
        }

        [Fact]
        public async Task ImportProxyIceIsNotSupportedHere()
        {
            Assert.Equal(ExitCode.Success, await Run("import-proxy-ice", "--key", "Software\\ICE", "-c", _configFile));
            Assert.Null(Saved.ProxyServer);
        }

        [Fact]
        public async Task VerbsThatCheckTheEnvironmentStopAtTheOnsiteIntegrityCheck()
        {
            foreach (var verb in new[] { "run", "verify-build", "exit-codes" })
            {
                var error = await Assert.ThrowsAsync<TypeInitializationException>(() => Run(verb, "-c", _configFile));
                Assert.Equal("PrinterAudit.IntegrityGuard", error.TypeName);
            }
            Assert.False(File.Exists(_configFile));
        }

        [Fact]
        public void InstallerNamesGivePinServerAndChannel()
        {
            var onlyPin = InstallerHelper.ExtractMetadata("/downloads/IXMEBEX_Setup_ABCD1234.exe", null);
            Assert.Equal("ABCD1234", onlyPin.Pin);
            Assert.Null(onlyPin.ServerUrl);
            Assert.Null(onlyPin.ReleaseChannel);

            var serverOnly = InstallerHelper.ExtractMetadata("http://127.0.0.1:18080!", null);
            Assert.Equal("http://127.0.0.1:18080/", serverOnly.ServerUrl);
            Assert.Null(serverOnly.Pin);

            Assert.Null(InstallerHelper.ExtractMetadata(" ", null));
        }
    }
}

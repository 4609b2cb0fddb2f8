using System;
using System.IO;
using System.Resources;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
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
        public async Task AnUnknownVerbGivesTheUsageCode()
        {
            Assert.Equal(ExitCode.Usage, await Run("no-such-verb"));
        }

        [Fact]
        public async Task HostinfoShowsTheConfigAndLogPaths()
        {
            Assert.Equal(ExitCode.Success, await Run("config", "--write-template-only", "-c", _configFile));
            var log = Path.Combine(Path.GetDirectoryName(_configFile), "hostinfo.log");
            Assert.Equal(ExitCode.Success, await Run("hostinfo", "--show-paths", "-c", _configFile, "--log-file", log));

            // the first config path is the working folder's; the first log path is beside the config file
            Assert.Matches($@"  1  \w*\s+{Regex.Escape(Path.Combine(Environment.CurrentDirectory, "ixmebex.config"))}\n", File.ReadAllText(log));
            Assert.Matches($@"  1  \w*\s+{Regex.Escape(Path.Combine(Path.GetDirectoryName(_configFile), "logs"))}\n", File.ReadAllText(log));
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

            // a name with its folder keeps its server and whole PIN; a GUID cut short gives no PIN
            Assert.Equal(ExitCode.Success, await Run("config", "-c", _configFile, "--installer", "/tmp/dl/127.0.0.1!5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01.exe"));
            Assert.Equal("5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", Saved.Pin);
            Assert.Equal("https://127.0.0.1/", Saved.Server);
            Assert.Equal(ExitCode.Success, await Run("config", "-c", _configFile, "--installer", "/tmp/dl/5f0c8a52-3c55-4a8e-9d3c.exe"));
            Assert.Equal("5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", Saved.Pin);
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
            Assert.Equal(ExitCode.Success, await Run("set-pin", "http://127.0.0.1:18080! 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", "-c", _configFile));
            Assert.Equal("5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", Saved.Pin);
            Assert.Equal("http://127.0.0.1:18080/", Saved.Server);
            var written = File.ReadAllText(_configFile);
            Assert.Equal(ExitCode.Success, await Run("set-pin", "http://127.0.0.1:18080! 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", "-c", _configFile));
            Assert.Equal(written, File.ReadAllText(_configFile));

            Assert.Equal(ExitCode.SetPinNoMetadata, await Run("set-pin", "no pin here!", "-c", _configFile));
            Assert.Equal(written, File.ReadAllText(_configFile));
        }

        [Fact]
        public async Task ImportProxyIceIsNotSupportedHere()
        {
            Assert.Equal(ExitCode.Success, await Run("import-proxy-ice", "--key", "Software\\ICE", "-c", _configFile));
            Assert.Null(Saved.ProxyServer);
        }

        [Fact]
        public async Task RunStopsWhereTheObfuscationChecksReadTheFirstHiddenValue()
        {
            var error = await Assert.ThrowsAsync<MissingManifestResourceException>(() => Run("run", "-c", _configFile));
            Assert.Equal("DataConversion.StringTable", error.Message);
            Assert.False(File.Exists(_configFile));
        }
    }
}

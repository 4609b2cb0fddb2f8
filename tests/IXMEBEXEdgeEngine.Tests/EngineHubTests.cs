using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>A hub stand-in and an activated engine connected to it, as `run --force-server … --allow-unsecure-hub-connections` starts it.</summary>
    public sealed class RunningEngine : IDisposable
    {
        public RunningEngine()
        {
            Hub = new HubStandIn();
            ConfigFile = NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\nLogStatsInterval: 1\n");
            Engine = StartEngine(Hub, ConfigFile, Exited).Result;
            Hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
        }

        public HubStandIn Hub { get; }
        public string ConfigFile { get; }
        public EdgeEngine Engine { get; }
        public TaskCompletionSource<ExitCode> Exited { get; } = new TaskCompletionSource<ExitCode>();

        /// <summary>A config file in a folder of its own, which its engine also writes its log into.</summary>
        public static string NewConfigFile(string body)
        {
            var path = Path.Combine(Path.GetTempPath(), "ixmebex-" + Guid.NewGuid().ToString("N"), "ixmebex.config");
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, body + "LogPath: \"" + Path.GetDirectoryName(path) + "\"\n");
            return path;
        }

        public static Task<EdgeEngine> StartEngine(HubStandIn hub, string configFile, TaskCompletionSource<ExitCode> exited, IHostPlatform platform = null) =>
            StartEngine(configFile, new IxmebexConfig { ForceServer = hub.Url, AllowUnsecureHubConnections = true, LocalWebPort = "off" }, exited, platform);

        /// <summary>Starts the engine as `run` does with <paramref name="options"/>; unless they name one, its registry is a free port on 127.0.0.1, as is its update server.</summary>
        public static async Task<EdgeEngine> StartEngine(string configFile, IxmebexConfig options, TaskCompletionSource<ExitCode> exited, IHostPlatform platform = null)
        {
            options.RegistrationServer = options.RegistrationServer ?? $"127.0.0.1:{StandIn.FreePort()}";
            options.AutoUpdateUrl = $"http://127.0.0.1:{StandIn.FreePort()}/latest.json";
            var engine = await EdgeEngine.StartAsync(platform ?? HostPlatformFactory.GetHostPlatform(), configFile, options);
            engine.EnvironmentExitAction = code => exited.TrySetResult(code);
            return engine;
        }

        /// <summary>Waits until the log of the engine started on <paramref name="configFile"/> holds <paramref name="text"/>; gives the log read then.</summary>
        public static string WaitForLog(string configFile, string text, TimeSpan timeout)
        {
            var file = Path.Combine(Path.GetDirectoryName(configFile), LoggingHelpers.LogFileName);
            string log = null;
            StandIn.Until(() =>
            {
                if (!File.Exists(file))
                    return false;
                using (var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                    return (log = reader.ReadToEnd()).Contains(text);
            }, timeout, "the log line " + text);
            return log;
        }

        public void Dispose()
        {
            Engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
            Hub.Dispose();
        }
    }

    /// <summary>Activation by PIN on engines of its own, apart from EngineHubTests' engine (the log follows the engine started last).</summary>
    public class EngineActivationTests
    {
        [Fact]
        public async Task ActivatesByPinThenConnectsWithTheSharedKeyItSaved()
        {
            using (var hub = new HubStandIn())
            {
                var configFile = RunningEngine.NewConfigFile("Pin: 9d2b7c1e-6a4f-4e1b-8c3d-5e7f9a1b2c3d\n");
                var exited = new TaskCompletionSource<ExitCode>();
                var engine = await RunningEngine.StartEngine(hub, configFile, exited);
                hub.WaitFor(line => line.Contains("new SharedKey issued"), TimeSpan.FromSeconds(60));
                StandIn.Until(() => !string.IsNullOrEmpty(new HjsonConfig(File.ReadAllText(configFile)).SharedKey), TimeSpan.FromSeconds(30), "the saved SharedKey");
                engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                Assert.Equal(ExitCode.Success, await exited.Task);

                var saved = new HjsonConfig(File.ReadAllText(configFile));
                Assert.False(string.IsNullOrEmpty(saved.SharedKey));
                Assert.StartsWith(hub.Url, saved.Server);

                var secondStart = RunningEngine.NewConfigFile(File.ReadAllText(configFile).Replace("LogPath", "OldLogPath") + "\n");
                engine = await RunningEngine.StartEngine(hub, secondStart, exited = new TaskCompletionSource<ExitCode>());
                hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
                engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                await exited.Task;
            }
        }
    }

    public class EngineHubTests : IClassFixture<RunningEngine>
    {
        private readonly RunningEngine _running;

        public EngineHubTests(RunningEngine running)
        {
            _running = running;
        }

        private HubStandIn Hub => _running.Hub;

        [Fact]
        public void SendsItsHeartbeatAtTheInterval()
        {
            Hub.WaitFor(line => line.Contains("\"EdgeHeartbeat\""), TimeSpan.FromSeconds(60));
        }

        private void WaitForLog(string text) => RunningEngine.WaitForLog(_running.ConfigFile, text, TimeSpan.FromSeconds(30));

        [Fact]
        public void LogsTheServersLogMessage()
        {
            Hub.Send("LogMessage [\"hello from the hub\"]");
            WaitForLog("Received LogMessage from server");
        }

        [Fact]
        public void ReconnectsAfterTheServerDisconnectsIt()
        {
            Hub.Send("DisconnectWithCode [\"ConnectionError\", \"test\"]");
            WaitForLog("Server has signaled for disconnect with code: ConnectionError");
            Hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(90));
        }

        [Fact]
        public void AsksASilentRegistryAgainWithinAMinute() => WaitForLog("did not answer, retrying in 00:01:00");

        [Fact]
        public void LogsItsStatsAtTheInterval() => WaitForLog("Stats: SNMP: 0 queued");

        [Fact]
        public void TakesTheServersConfigRoot()
        {
            Hub.Send("UpdateConfigRoot [{\"Debug\": true}]");
            WaitForLog("Debug: True");
            Hub.Send("HubHeartbeat [{}]");
            WaitForLog("Received a heartbeat from hub.");
        }

        [Fact]
        public void ListsAndUploadsItsLogFiles()
        {
            WaitForLog("Engine");
            Hub.Send("QueryLogFiles []");
            Hub.WaitFor(line => line.Contains("\"EdgeLogFileList\"") && line.Contains(LoggingHelpers.LogFileName), TimeSpan.FromSeconds(30));

            Hub.Send($"FetchLogFile [\"1\", \"{LoggingHelpers.LogFileName}\"]");
            StandIn.Until(() => Directory.Exists(Hub.UploadDir) && Directory.EnumerateFiles(Hub.UploadDir, "*", SearchOption.AllDirectories).Any(), TimeSpan.FromSeconds(30), "the uploaded log");

            Hub.Send("FetchLogFile [\"1\", \"no-such.log\"]");
            Hub.WaitFor(line => line.Contains("\"EdgeLogFileTransportError\"") && line.Contains("no-such.log"), TimeSpan.FromSeconds(30));
        }
    }
}

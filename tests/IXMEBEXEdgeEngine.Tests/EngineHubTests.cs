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
        public static readonly string LogFolder = Path.Combine(Path.GetTempPath(), "ixmebex-test-logs-" + Guid.NewGuid().ToString("N"));

        public RunningEngine()
        {
            Hub = new HubStandIn();
            Engine = StartEngine(Hub, NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: 07a27bbc8d6b7b1b88abdaea5039a32ebbf2916c\nLogStatsInterval: 1\n"), Exited).Result;
            Hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
        }

        public HubStandIn Hub { get; }
        public EdgeEngine Engine { get; }
        public TaskCompletionSource<ExitCode> Exited { get; } = new TaskCompletionSource<ExitCode>();

        public static string NewConfigFile(string body)
        {
            var path = Path.Combine(Path.GetTempPath(), "ixmebex-" + Guid.NewGuid().ToString("N"), "ixmebex.config");
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            Directory.CreateDirectory(LogFolder);
            File.WriteAllText(path, body + "LogPath: \"" + LogFolder + "\"\n");
            return path;
        }

        public static async Task<EdgeEngine> StartEngine(HubStandIn hub, string configFile, TaskCompletionSource<ExitCode> exited)
        {
            var options = new IxmebexConfig { ForceServer = hub.Url, AllowUnsecureHubConnections = true, LocalWebPort = "off" };
            var engine = await EdgeEngine.StartAsync(HostPlatformFactory.GetHostPlatform(), configFile, options);
            engine.EnvironmentExitAction = code => exited.TrySetResult(code);
            return engine;
        }

        /// <summary>Waits until the engine's log file holds <paramref name="text"/>.</summary>
        public static async Task WaitForLog(string text, TimeSpan timeout)
        {
            var until = DateTime.UtcNow + timeout;
            var file = Path.Combine(LogFolder, LoggingHelpers.LogFileName);
            while (DateTime.UtcNow < until)
            {
                if (File.Exists(file))
                    using (var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                        if (reader.ReadToEnd().Contains(text))
                            return;
                await Task.Delay(200);
            }
            throw new TimeoutException("The engine logged no " + text);
        }

        public void Dispose()
        {
            Engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
            Hub.Dispose();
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
        public async Task ActivatesByPinThenConnectsWithTheSharedKeyItSaved()
        {
            using (var hub = new HubStandIn())
            {
                var configFile = RunningEngine.NewConfigFile("Pin: 9d2b7c1e-6a4f-4e1b-8c3d-5e7f9a1b2c3d\n");
                var exited = new TaskCompletionSource<ExitCode>();
                var engine = await RunningEngine.StartEngine(hub, configFile, exited);
                hub.WaitFor(line => line.Contains("new SharedKey issued"), TimeSpan.FromSeconds(60));
                var until = DateTime.UtcNow.AddSeconds(30);
                while (string.IsNullOrEmpty(new HjsonConfig(File.ReadAllText(configFile)).SharedKey) && DateTime.UtcNow < until)
                    await Task.Delay(200);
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

        [Fact]
        public void SendsItsHeartbeatAtTheInterval()
        {
            Hub.WaitFor(line => line.Contains("\"EdgeHeartbeat\""), TimeSpan.FromSeconds(60));
        }

        [Fact]
        public async Task LogsTheServersLogMessage()
        {
            Hub.Send("LogMessage [\"hello from the hub\"]");
            await RunningEngine.WaitForLog("Received LogMessage from server", TimeSpan.FromSeconds(30));
        }

        [Fact]
        public async Task ReconnectsAfterTheServerDisconnectsIt()
        {
            Hub.Send("DisconnectWithCode [\"ConnectionError\", \"test\"]");
            await RunningEngine.WaitForLog("Server has signaled for disconnect with code: ConnectionError", TimeSpan.FromSeconds(30));
            Hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(90));
        }

        [Fact]
        public async Task LogsItsStatsAtTheInterval()
        {
            await RunningEngine.WaitForLog("SNMP: ", TimeSpan.FromSeconds(30));
        }

        [Fact]
        public async Task TakesTheServersConfigRoot()
        {
            Hub.Send("UpdateConfigRoot [{\"Debug\": true}]");
            await RunningEngine.WaitForLog("Debug: True", TimeSpan.FromSeconds(30));
            Hub.Send("HubHeartbeat [{}]");
            await RunningEngine.WaitForLog("Received a heartbeat from hub.", TimeSpan.FromSeconds(30));
        }

        [Fact]
        public async Task ListsAndUploadsItsLogFiles()
        {
            await RunningEngine.WaitForLog("Engine", TimeSpan.FromSeconds(30));
            Hub.Send("QueryLogFiles []");
            Hub.WaitFor(line => line.Contains("\"EdgeLogFileList\"") && line.Contains(LoggingHelpers.LogFileName), TimeSpan.FromSeconds(30));

            Hub.Send($"FetchLogFile [\"1\", \"{LoggingHelpers.LogFileName}\"]");
            var until = DateTime.UtcNow.AddSeconds(30);
            while (!(Directory.Exists(Hub.UploadDir) && Directory.EnumerateFiles(Hub.UploadDir, "*", SearchOption.AllDirectories).Any()) && DateTime.UtcNow < until)
                await Task.Delay(200);
            Assert.NotEmpty(Directory.EnumerateFiles(Hub.UploadDir, "*", SearchOption.AllDirectories));
        }
    }
}

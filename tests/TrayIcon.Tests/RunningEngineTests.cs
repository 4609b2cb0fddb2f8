using System;
using System.IO;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using IXMEBEX.Edge.TrayIcon;
using Xunit;

namespace TrayIcon.Tests
{
    // The tray's block for an engine started as `run --local-web-port PORT`, with no hub, registry or update server to reach (one free
    // port where nothing answers): it shows the engine's state and PIN.
    public class RunningEngineTests
    {
        [Fact]
        public void Status_line_and_pin_come_from_a_running_engine()
        {
            var folder = Path.Combine(Path.GetTempPath(), "ixmebex-tray-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            var configFile = Path.Combine(folder, "ixmebex.config");
            File.WriteAllText(configFile, "Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nLogPath: \"" + Path.Combine(folder, "logs") + "\"\n");
            var port = FakeEngine.FreePort();
            var silent = FakeEngine.FreePort();
            var options = new IxmebexConfig { ForceServer = $"http://127.0.0.1:{silent}/", AllowUnsecureHubConnections = true, LocalWebPort = port.ToString(),
                RegistrationServer = $"127.0.0.1:{silent}", AutoUpdateUrl = $"http://127.0.0.1:{silent}/" };
            var engine = EdgeEngine.StartAsync(HostPlatformFactory.GetHostPlatform(), configFile, options).Result;
            engine.EnvironmentExitAction = code => { };
            try
            {
                var tray = Display.OnUiThread(() => new PulseTrayIcon(false, showIcon: false));
                var ui = tray.AddRemote(new Uri($"http://127.0.0.1:{port}"), null);

                var status = Task.Run(() => ui.RefreshStatus()).Result;

                Assert.Matches("^(Not Connected|Not activated)", status.OverallStatus); // the engine's connection, or its activation before its first try
                Assert.Equal("5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", status.ActivationPin);
                Assert.Equal("Activation PIN: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01", ui.DropDownItems[2].Text);
            }
            finally
            {
                engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
            }
        }
    }
}

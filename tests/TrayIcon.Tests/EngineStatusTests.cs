using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.TrayIcon;
using Xunit;

namespace TrayIcon.Tests
{
    // One engine's block of the tray menu (PulseInstanceUI) polling the engine's "/" on a fake engine.
    public class EngineStatusTests : IDisposable
    {
        readonly FakeEngine _engine = new FakeEngine();
        readonly PulseTrayIcon _tray;

        public EngineStatusTests()
        {
            _tray = Display.OnUiThread(() => new PulseTrayIcon(false, showIcon: false));
        }

        public void Dispose() => _engine.Dispose();

        static Status EngineStatus(string activation, string connection, Uri configUrl = null) => new Status
        {
            Version = "1.4.0.0",
            GlobalStatus = new GlobalStatus { Activation = activation, Connection = connection, ServerConfigUrl = configUrl },
            EdgeId = "edge-1",
        };

        ToolStripItem Item(PulseInstanceUI ui, string textStart)
            => ui.DropDownItems.Cast<ToolStripItem>().Single(x => x.Text.StartsWith(textStart));

        [Fact]
        public void Status_line_is_the_engines_connection_and_configure_opens_the_servers_config_url()
        {
            _engine.Status = EngineStatus("Activated", "Connected", configUrl: new Uri("http://127.0.0.1:9/pfe/config/edge-1"));
            var ui = _tray.AddRemote(_engine.Uri, "engine-host");

            var status = Task.Run(() => ui.RefreshStatus()).Result; // as the tray does: off the thread that made the menu

            Assert.Equal("engine-host (127.0.0.1)", ui.Text);
            Assert.Equal("Connected", status.OverallStatus);
            Assert.Equal("Connected", ui.DropDownItems[0].Text);
            var configure = Item(ui, "&Configure");
            Assert.True(configure.Available);
            Assert.Equal("http://127.0.0.1:9/pfe/config/edge-1", configure.Tag.ToString());
            Assert.Null(status.ActivationPin);
            Assert.False(Item(ui, "PIN").Available);
            Assert.NotNull(ui.LastSeen);
        }

        [Fact]
        public void Engine_up_to_1_3_2_gets_its_config_url_made_from_the_hub_url()
        {
            _engine.Status = EngineStatus("Activated", "Connected to 127.0.0.1");
            _engine.Status.Version = "1.3.1.7";
            _engine.Status.GlobalStatus.ServerUrl = new IxmebexHubServerUri("http://127.0.0.1:9/dcahub");
            var ui = _tray.AddRemote(_engine.Uri, null);

            var status = Task.Run(() => ui.RefreshStatus()).Result;

            Assert.Equal(new Uri("http://127.0.0.1:9/app/#!/dcas/edge-1/config"), status.ServerConfigUrl);
            Assert.True(Item(ui, "&Configure").Available);
        }

        [Fact]
        public void Engine_not_answering_gives_an_error_status()
        {
            var ui = _tray.AddRemote(new Uri($"http://127.0.0.1:{FakeEngine.FreePort()}"), null);

            var status = Task.Run(() => ui.RefreshStatus()).Result; // as the tray does: off the thread that made the menu

            Assert.StartsWith("Error getting status: ", status.OverallStatus);
            Assert.Null(ui.LastSeen);
        }
    }
}

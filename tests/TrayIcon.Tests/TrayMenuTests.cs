using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using IXMEBEX.Edge.TrayIcon;
using Xunit;

namespace TrayIcon.Tests
{
    // The tray's menu as the program builds it, on a host without a Windows service manager or WMI (Mono).
    public class TrayMenuTests
    {
        [Fact]
        public void Menu_holds_the_local_block_then_remotes_and_exit_and_the_status_item_opens_the_engines_page()
        {
            var tray = Display.OnUiThread(() => new PulseTrayIcon(false, showIcon: false));
            var local = tray.AddLocal("IXMEBEXPulse");
            var uri = new Uri("http://127.0.0.1:9");

            var remote = tray.AddRemote(uri, "other");

            // the status item opens the engine's page through xdg-open: a recording one first on PATH
            var folder = Path.Combine(Path.GetTempPath(), "xdg-open-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "xdg-open"), $"#!/bin/sh\necho \"$1\" > {folder}/opened\n");
            Display.Sh($"chmod +x {folder}/xdg-open").WaitForExit();
            var path = Environment.GetEnvironmentVariable("PATH");
            Environment.SetEnvironmentVariable("PATH", folder + ":" + path);
            Display.OnUiThread(() => { remote.DropDownItems[0].PerformClick(); return 0; });
            Environment.SetEnvironmentVariable("PATH", path);
            Display.WaitUntil(() => File.Exists(Path.Combine(folder, "opened")) && File.ReadAllText(Path.Combine(folder, "opened")) == uri + "\n");

            var items = tray.TrayIcon.ContextMenuStrip.Items.Cast<ToolStripItem>().ToList();
            Assert.Equal(Application.ProductName, items[0].Text);
            Assert.Equal("E&xit Service Monitor", items.Last().Text);
            Assert.True(items.IndexOf(remote) < items.IndexOf(local));
            Assert.Same(remote, tray.AddRemote(uri, "other"));
            tray.RemoveRemote(uri);
            Assert.DoesNotContain(remote, tray.TrayIcon.ContextMenuStrip.Items.Cast<ToolStripItem>());
        }

        [Fact]
        public void Local_service_without_service_manager_counts_as_not_installed()
        {
            var tray = Display.OnUiThread(() => new PulseTrayIcon(false, showIcon: false));
            var local = tray.AddLocal("IXMEBEXPulse");

            var status = Task.Run(() => local.RefreshStatus()).Result;

            Assert.Null(status.AcceptServiceStart);
            Assert.Null(status.AcceptServiceStop);
            Assert.Contains(tray.TrayIcon.ContextMenuStrip.Items.Cast<ToolStripItem>(), x => x.Text == "Local Service (" + Environment.MachineName + ")");
        }
    }
}

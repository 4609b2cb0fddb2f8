using System.IO;
using System.Text;
using IXMEBEX.Edge.TrayIcon.Configuration;
using Xunit;

namespace TrayIcon.Tests
{
    // The tray's own config file (dcatray.config, HJSON) and the effective config over it and the defaults.
    public class ConfigFileTests
    {
        static MemoryStream File(string text)
        {
            var stream = new MemoryStream();
            stream.Write(Encoding.UTF8.GetBytes(text), 0, Encoding.UTF8.GetByteCount(text));
            return stream;
        }

        [Fact]
        public void RemoteEnabled_is_read_from_the_file()
        {
            var file = new TrayIconConfigFile(File("# tray\nRemoteEnabled: true\n"));

            Assert.True(file.RemoteEnabled);
            Assert.True(new TrayIconEffectiveConfig(file, TrayIconDefaultConfig.Default).RemoteEnabled);
        }

        [Fact]
        public void Missing_RemoteEnabled_falls_to_the_default()
        {
            var file = new TrayIconConfigFile(File("{}"));

            Assert.Null(file.RemoteEnabled);
            Assert.False(new TrayIconEffectiveConfig(file, TrayIconDefaultConfig.Default).RemoteEnabled);
        }

        [Fact]
        public void Setting_RemoteEnabled_writes_the_file()
        {
            var stream = File("# tray\nRemoteEnabled: true\n");

            new TrayIconConfigFile(stream).RemoteEnabled = false;

            Assert.False(new TrayIconConfigFile(stream).RemoteEnabled);
        }
    }
}

using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Xunit;

namespace IXMEBEX.Edge.Common.Tests
{
    public class CommonTests
    {
        [Fact]
        public async Task MessageBusDeliversByType()
        {
            var bus = new MessageBus();
            string received = null;
            int numbers = 0;
            bus.Subscribe<string>(s => received = s);
            bus.Subscribe<int>(_ => numbers++);
            await bus.Publish("hello");
            Assert.Equal("hello", received);
            Assert.Equal(0, numbers);
        }

        [Fact]
        public void HandshakeRoundTripsWithTheActivationKey()
        {
            var token = HandshakeHelper.Encode(new Handshake { EdgeId = "edge-1", Pin = "1234" }, HandshakeHelper.ActivationKey);
            Assert.Equal("edge-1", HandshakeHelper.Decode(token, HandshakeHelper.ActivationKey).EdgeId);
            Assert.Throws<ArgumentException>(() => HandshakeHelper.Encode(new Handshake(), "short"));
        }

        [Fact]
        public void RuntimeFilePathCreatesItsFolderWhenWriting()
        {
            var root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            try
            {
                var path = new RuntimeFilePath(root, new[] { "sub" }, "file.txt");
                Assert.False(path.TryOpenFile(FileMode.Open, FileAccess.Read, FileShare.Read, out _));
                Assert.True(path.TryOpenFile(FileMode.Create, FileAccess.Write, FileShare.None, out FileStream stream));
                stream.Dispose();
                Assert.True(File.Exists(Path.Combine(root, "sub", "file.txt")));
            }
            finally
            {
                Directory.Delete(root, true);
            }
        }

        [Fact]
        public void ResolveIPsWaitsForTheHostNameLookups()
        {
            var ips = IpRangeCollection.Parse(new[] { "10.0.0.1", "printer.test" },
                async name => { await Task.Delay(300); return IPAddress.Parse("10.0.0.9"); }, TimeSpan.FromMinutes(1));

            Assert.Equal(new[] { "10.0.0.1", "printer.test=10.0.0.9" }, ips.ResolveIPs(default).Select(x => x.Item1 is string name ? $"{name}={x.Item2}" : x.Item2.ToString()));
        }
    }
}

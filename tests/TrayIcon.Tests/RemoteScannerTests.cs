using System.Collections.Generic;
using System.Net;
using System.Threading;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.TrayIcon.Remote;
using Xunit;

namespace TrayIcon.Tests
{
    // The remote-instance scan's parts, on loopback addresses only: an engine answering "/hostinfo" on 127.0.0.1
    // and nothing listening on 127.0.0.2.
    public class RemoteScannerTests : System.IDisposable
    {
        readonly FakeEngine _engine = new FakeEngine
        {
            HostInfo = new IxmebexHostInfo
            {
                IXMEBEXBaseVersion = "1.4.0.0",
                Environment = new IxmebexHostInfo.EnvironmentInfo { Hostname = "engine-host" }
            }
        };

        public void Dispose() => _engine.Dispose();

        [Fact]
        public void Scan_reports_only_the_answering_address()
        {
            var found = new List<RemotePulseScanner.DiscoveredRemote>();

            RemotePulseScanner.DiscoverPulseInstancesAsync(
                new[] { IPAddress.Parse("127.0.0.2"), IPAddress.Loopback }, CancellationToken.None,
                remote => { lock (found) found.Add(remote); }, _engine.Port).Wait();

            Assert.Equal(_engine.Uri, Assert.Single(found).Uri);
            Assert.Equal("engine-host", found[0].Hostname);
        }
    }
}

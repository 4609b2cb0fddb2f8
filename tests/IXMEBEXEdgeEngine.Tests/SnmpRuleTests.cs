using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Scanning;
using Lextm.SharpSnmpLib;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    public class SnmpRuleTests
    {
        private static SnmpResult Response(string oid) => new SnmpResult<int> { ResponseOid = new ObjectIdentifier(oid) };

        [Fact]
        public void WalkGoesOnOnlyForwardAndInsideTheBase()
        {
            var baseOid = new ObjectIdentifier("1.3.6.1.2.1.43.11");
            var request = new ObjectIdentifier("1.3.6.1.2.1.43.11.1.1.6.1.1");
            Assert.True(SnmpTreeScan.IsValidGetNextResponse(baseOid, request, Response("1.3.6.1.2.1.43.11.1.1.6.1.2")));
            Assert.False(SnmpTreeScan.IsValidGetNextResponse(baseOid, request, Response("1.3.6.1.2.1.43.11.1.1.6.1.1")), "a repeated OID ends the walk");
            Assert.False(SnmpTreeScan.IsValidGetNextResponse(baseOid, request, Response("1.3.6.1.2.1.43.12.1.1.4.1.1")), "leaving the base ends the walk");
            Assert.False(SnmpTreeScan.IsValidGetNextResponse(baseOid, request, new SnmpErrorResult()), "an error ends the walk");
        }

        [Fact]
        public void TableTemplateSplitsColumnAndRow()
        {
            var table = new SnmpTableScan.TemplatedObjectIdentifier("1.3.6.1.2.1.43.11.1.1.{col}.1.{row}");
            Assert.Equal("1.3.6.1.2.1.43.11.1.1", table.BaseOid.ToString());
            Assert.Equal("1.3.6.1.2.1.43.11.1.1.9", table.GetColumnOid(9).ToString());
            Assert.True(table.TryParseRowCol(new ObjectIdentifier("1.3.6.1.2.1.43.11.1.1.9.1.2"), out var col, out var row));
            Assert.Equal((9u, 2u), (col, row));
            Assert.False(table.TryParseRowCol(new ObjectIdentifier("1.3.6.1.2.1.43.11.1.1.9.1"), out _, out _), "a short OID is no cell");
        }

        /// <summary>Records where AsyncSnmp sends; nothing is sent at all.</summary>
        private class RecordingSocket : AsyncUdpSocket
        {
            public ConcurrentQueue<int> Ports { get; } = new ConcurrentQueue<int>();
            public override Task<bool> Send(IPEndPoint ipEndPoint, byte[] data)
            {
                Ports.Enqueue(ipEndPoint.Port);
                return Task.FromResult(true);
            }
        }

        [Fact]
        public async Task QueueSendsByPriorityAndRetriesOnTimeout()
        {
            var socket = new RecordingSocket();
            var snmp = new AsyncSnmp(socket, null, new EffectiveIxmebexConfig(
                new IxmebexConfig { SnmpTimeout = 200, SnmpRetries = 1, SnmpMaxConcurrent = 1 }, DefaultIxmebexConfig.Default)) { CleanupInterval = 50.Milliseconds() };
            SnmpRequestResult Get(int port, SnmpQueuePriority priority) =>
                snmp.Get(SnmpStandIn.Device(port: port).SnmpEndpoint, new ObjectIdentifier("1.3.6.1.2.1.1.5.0"), priority);
            var first = Get(9, SnmpQueuePriority.Scan);
            await first.Sent;
            var rest = new[] { Get(10, SnmpQueuePriority.Low), Get(11, SnmpQueuePriority.Discovery), Get(12, SnmpQueuePriority.Highest) };
            await Task.WhenAll(rest.Concat(new[] { first }).Select(x => x.Received));

            // one request in flight at a time; the highest priority goes next (with twice the retries), then the retry of
            // the first request, then by priority; each is retried after its timeout
            Assert.Equal(new[] { 9, 12, 12, 12, 9, 11, 11, 10, 10 }, socket.Ports);
        }
    }
}

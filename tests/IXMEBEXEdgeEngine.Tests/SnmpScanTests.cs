using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning;
using Lextm.SharpSnmpLib;
using NLog;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>Each scan instruction type through ScanRunnerFactory and AsyncSnmp against the snmpd stand-in.</summary>
    [Collection("snmpd")]
    public class SnmpScanTests
    {
        private readonly SnmpStandIn _snmpd;

        public SnmpScanTests(SnmpStandIn snmpd)
        {
            _snmpd = snmpd;
        }

        private async Task<List<ScannedData>> Scan(string instruction, SnmpDevice device = null) =>
            (await _snmpd.Scans.GetScanRunner(instruction).Execute(device ?? SnmpStandIn.Device(), CancellationToken.None)).ToList();

        [Fact]
        public async Task SnmpTreeWalksTheSubtreeOnly()
        {
            var result = await Scan("snmptree;1.3.6.1.2.1.43.11.1.1.6");
            Assert.Equal(new[] { "1.3.6.1.2.1.43.11.1.1.6.1.1", "1.3.6.1.2.1.43.11.1.1.6.1.2" }, result.Select(x => x.Id));
            Assert.Equal(new object[] { "Black Cartridge HP CE390X", "Maintenance Kit HP CE731A" }, result.Select(x => x.Data));
        }

        [Fact]
        public async Task SnmpIndexListsEachIndexOnce()
        {
            // HP's subtree holds several OIDs under enterprise 11; the index scan skips past them in one step
            var result = await Scan("snmpindex;1.3.6.1.4.1");
            Assert.Equal(new object[] { 11u }, result.Select(x => x.Data));
            var supplies = await Scan("snmpindex;1.3.6.1.2.1.43.11.1.1.6");
            Assert.Equal(new object[] { 1u }, supplies.Select(x => x.Data));
        }

        [Fact]
        public async Task SnmpTableGivesColumnRowIds()
        {
            var result = await Scan("snmptable;1.3.6.1.2.1.43.11.1.1.{col}.1.{row};cols=6,9");
            Assert.Equal(new[] { "6,1", "6,2", "9,1", "9,2" }, result.Select(x => x.Id));
            Assert.Equal(new object[] { 62, 88 }, result.Skip(2).Select(x => x.Data));
        }

        [Fact]
        public async Task SnmpLocaleFallsBackToDefaultsWhereNothingAnswers()
        {
            var result = (await new SnmpLocaleScan(_snmpd.Snmp, SnmpQueuePriority.Scan).Execute(SnmpStandIn.Device(port: 1), CancellationToken.None)).ToList();
            Assert.Equal("en", result.Single(x => x.Id == "language").Data);
            Assert.Equal(106, result.Single(x => x.Id == "characterset").Data);
        }

        [Fact]
        public async Task IpAddressScanGivesTheAddress()
        {
            Assert.Equal("127.0.0.1", (await Scan("ipaddress")).Single().Data);
        }

        [Fact]
        public async Task DiscoveryReadsTheDeviceDetails()
        {
            var device = await new SnmpDiscoveryRunner(_snmpd.Scans).InitialQueryAsync(LogManager.GetLogger("test"), SnmpStandIn.Agent, new[] { SnmpProperties.V1Public });
            var info = device.DiscoveryInfo;
            Assert.StartsWith("HP LaserJet 600 M602 (Stand-in)", info.SysDescr);
            Assert.Equal("NPI0EDGE01", info.SysName);
            Assert.Equal("1.3.6.1.4.1.11.2.3.9.1", info.SysObjectID);
            Assert.Equal("HP LaserJet 600 M602", info.PrtGeneralName);
            Assert.Equal("HP LaserJet 600 M602", info.HrDeviceDescr);
            Assert.Equal(new uint[] { 11 }, info.EnterpriseNumbers);
            Assert.Equal("en", info.LocaleLanguage);
            Assert.Equal(3, info.LocaleCharacterSet);
        }

        [Fact]
        public async Task DiscoveryKeepsADeviceThatStopsAnsweringAfterItsSysDescr()
        {
            // a relay that passes the first request (sysDescr) on to the stand-in and drops the rest
            using (var relay = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            using (var agent = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                _ = Task.Run(async () =>
                {
                    var request = await relay.ReceiveAsync();
                    await agent.SendAsync(request.Buffer, request.Buffer.Length, SnmpStandIn.Agent);
                    var reply = await agent.ReceiveAsync();
                    await relay.SendAsync(reply.Buffer, reply.Buffer.Length, request.RemoteEndPoint);
                });
                var device = await new SnmpDiscoveryRunner(_snmpd.Scans).InitialQueryAsync(LogManager.GetLogger("test"), (IPEndPoint)relay.Client.LocalEndPoint, new[] { SnmpProperties.V1Public });
                Assert.StartsWith("HP LaserJet 600 M602 (Stand-in)", device.DiscoveryInfo.SysDescr);
                Assert.Empty(device.DiscoveryInfo.EnterpriseNumbers);
            }
        }

        [Fact]
        public async Task SilentAddressTimesOutAfterRetries()
        {
            var started = DateTime.UtcNow;
            var result = await _snmpd.Snmp.Get(SnmpStandIn.Device(port: 1).SnmpEndpoint, new ObjectIdentifier("1.3.6.1.2.1.1.5.0"), SnmpQueuePriority.Scan).Received;
            Assert.IsType<SnmpTimeoutException>(((SnmpErrorResult)result).Exception);
            Assert.True(DateTime.UtcNow - started >= TimeSpan.FromSeconds(2), "one timeout of 1s and one retry of 1s");
            await Assert.ThrowsAsync<SnmpTimeoutException>(() => Scan("snmptree;1.3.6.1.2.1.1", SnmpStandIn.Device(port: 1)));
        }

        [Fact]
        public async Task ErrorStatusComesBackAsAnError()
        {
            var error = await Assert.ThrowsAnyAsync<Exception>(() => Scan("snmp;1.3.6.1.2.1.1.99.0"));
            var snmpError = Assert.IsType<SnmpErrorException>(error.GetBaseException());
            Assert.Contains("NoSuchName", snmpError.Message);
        }
    }
}

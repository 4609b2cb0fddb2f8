using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>DiscoveryController on its own bus, built from the objects EdgeEngine gives it, against the snmpd stand-in.</summary>
    [Collection("snmpd")]
    public class DiscoveryControllerTests
    {
        private readonly SnmpStandIn _snmpd;
        private readonly MessageBus _bus = new MessageBus();
        private readonly DeviceRepository _devices = new DeviceRepository();
        private readonly GlobalStatus _status = new GlobalStatus();

        public DiscoveryControllerTests(SnmpStandIn snmpd)
        {
            _snmpd = snmpd;
        }

        private DiscoveryController Controller(IxmebexConfig options = null)
        {
            var config = new EffectiveIxmebexConfig(options ?? new IxmebexConfig(), DefaultIxmebexConfig.Default);
            return new DiscoveryController(null, _bus, config, _devices, new SnmpDiscoveryRunner(_snmpd.Scans), new LocalDnsClient(config), _status);
        }

        private static Task<T> Next<T>(MessageBus bus)
        {
            var received = new TaskCompletionSource<T>();
            bus.SubscribeOnce<T>(x => received.TrySetResult(x));
            return received.Task;
        }

        [Fact]
        public async Task ExcludedAddressesAreNotScanned()
        {
            var controller = Controller();
            await _bus.Publish(new ScanConfig { ScanRange = new ScanRange(new[] { "127.0.0.1" }), ExcludeRange = new Endpoints<string>(new[] { "127.0.0.0/30" }) });
            await controller.RunDiscovery();
            Assert.Equal(0, _devices.Count);
            Assert.Equal(0ul, _status.DiscoveryCurrentStats.Started);
            Assert.NotNull(_status.DiscoveryLastCompleted);
        }

        [Fact]
        public async Task ForcedRangeWinsAndOverlapsCountOnce()
        {
            var controller = Controller(new IxmebexConfig { ForceScanRange = new[] { "127.0.0.1", "127.0.0.1-127.0.0.1" } });
            await _bus.Publish(new ScanConfig { ScanRange = new ScanRange(new string[0]) });
            await controller.RunDiscovery();
            Assert.Equal(1, _devices.Count);
            Assert.Equal(1ul, _status.DiscoveryCurrentStats.Total);
            Assert.Equal(1ul, _status.DiscoveryCurrentStats.Found);
            await controller.RunDiscovery();
            Assert.Equal(1, _devices.Count);
        }

        [Fact]
        public async Task DiscoverSingleWhereNothingAnswersAddsNothing()
        {
            var result = Next<MdsRequestedScanDeviceResult>(_bus);
            Controller(new IxmebexConfig { SnmpTimeout = 300 });
            await _bus.Publish(new DiscoverSingleRequest { KeyOrIPAddress = "127.0.0.1:1", ScanInstructions = new ScanInstruction[0] });
            Assert.False(result.IsCompleted, "Publish ends once DiscoverSingle has, so an answer would be here");
            Assert.Equal(0, _devices.Count);
        }
    }
}

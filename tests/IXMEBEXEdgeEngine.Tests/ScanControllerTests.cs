using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>ScanController on its own bus, built from the objects EdgeEngine gives it, against the snmpd stand-in.</summary>
    [Collection("snmpd")]
    public class ScanControllerTests
    {
        private readonly SnmpStandIn _snmpd;
        private readonly MessageBus _bus = new MessageBus();
        private readonly DeviceRepository _devices = new DeviceRepository();
        private readonly ScanStatistics _statistics = new ScanStatistics();

        public ScanControllerTests(SnmpStandIn snmpd)
        {
            _snmpd = snmpd;
        }

        private ScanController Controller(IxmebexConfig options = null) =>
            new ScanController(null, _bus, new EffectiveIxmebexConfig(options ?? new IxmebexConfig(), DefaultIxmebexConfig.Default), _devices, _snmpd.Scans, _statistics);

        private static readonly ScanConfig EverySecond = new ScanConfig
        {
            ErrorCodeInterval = 1.Seconds(), SupplyInterval = 1.Seconds(), MeterInterval = 1.Seconds(), AttributeInterval = 1.Seconds()
        };

        private static DeviceScanInstructions Instructions(string key, params string[] ids) => new DeviceScanInstructions
        {
            Key = key, ServerDeviceId = "device-1", Scan = ids.Select(id => new ScanInstruction(id, ScanIntervals.Standard)).ToArray()
        };

        [Fact]
        public async Task InstructionsAreScannedOnTheirIntervalAndValuesPublished()
        {
            var packets = new BlockingCollection<DataValuePacket>();
            _bus.Subscribe<DataValuePacket>(p => packets.Add(p));
            _devices.Add(SnmpStandIn.Device());
            await Controller().Start();
            await _bus.Publish(EverySecond);
            await _bus.Publish(Instructions("127.0.0.1", "snmp;1.3.6.1.2.1.43.10.2.1.4.1.1", "ipaddress", "nosuchscan"));

            Assert.True(packets.TryTake(out var first, 10_000));
            Assert.Equal("device-1", first.ServerDeviceId);
            Assert.Equal(ScanIntervals.Standard, first.Interval);
            Assert.Equal(new object[] { "127.0.0.1", 123456u }, first.DataValues.OrderBy(x => x.Id).Select(x => x.Values.Single().Data));
            Assert.True(packets.TryTake(out _, 10_000), "scanned again on the next interval");
            Assert.True(_statistics.TotalScansCount >= 2);
            Assert.Equal(200, _statistics.MaxScansInProgress);
        }

        [Fact]
        public async Task SilentDeviceIsDisconnectedThenRemovedAfterTheGracePeriod()
        {
            var updated = new TaskCompletionSource<DeviceStatus>();
            var removed = new TaskCompletionSource<DateTime>();
            _bus.Subscribe<DeviceConnectionUpdated>(x => updated.TrySetResult(x.Device.DeviceState.State));
            _bus.Subscribe<DeviceRemoved>(x => removed.TrySetResult(DateTime.UtcNow));
            var device = _devices.Add(SnmpStandIn.Device(port: 1));
            await Controller(new IxmebexConfig { DisconnectedDeviceGracePeriod = 1500 }).Start();
            await _bus.Publish(EverySecond);
            await _bus.Publish(Instructions("127.0.0.1:1", "snmp;1.3.6.1.2.1.43.10.2.1.4.1.1", "ipaddress"));

            Assert.Equal(DeviceStatus.Disconnected, await Task.WhenAny(updated.Task, Task.Delay(15_000)) == updated.Task ? updated.Task.Result : DeviceStatus.Connected);
            var disconnectedAt = device.DeviceState.InterruptionTime;
            Assert.Same(removed.Task, await Task.WhenAny(removed.Task, Task.Delay(20_000)));
            Assert.True(removed.Task.Result - disconnectedAt >= TimeSpan.FromMilliseconds(1500));
            Assert.Equal(0, _devices.Count);
        }

        [Fact]
        public void NoMoreScansStartThanTheCap()
        {
            var controller = Controller(new IxmebexConfig { MaxScansInProgress = 1, SnmpTimeout = 2000 });
            foreach (var port in new[] { 1, 2 })
            {
                _devices.Add(SnmpStandIn.Device(port: port));
                _bus.Publish(Instructions("127.0.0.1:" + port, "snmp;1.3.6.1.2.1.1.5.0")).Wait();
            }

            controller.StartDueScans();
            Assert.Equal(1, controller.ScansInProgress);
            Assert.Single(_devices.GetDeviceScansDue());
        }

        [Fact]
        public void IntervalIsDueAgainOnlyAfterCompletionPlusInterval()
        {
            var device = SnmpStandIn.Device();
            device.SetData(new[] { new DeviceDatapoint(device, "ipaddress", null, ScanIntervals.Standard | ScanIntervals.Actinic) });
            Assert.Equal(ScanIntervals.Standard | ScanIntervals.Actinic, device.GetIntervalsDue(DateTime.UtcNow));

            device.MarkScanStarted(ScanIntervals.Standard);
            Assert.Equal(ScanIntervals.Actinic, device.GetIntervalsDue(DateTime.UtcNow));
            device.MarkScanCompleted(ScanIntervals.Standard, new ScanConfig { MeterInterval = 1.Minutes() });
            Assert.Equal(ScanIntervals.Actinic, device.GetIntervalsDue(DateTime.UtcNow.AddSeconds(59)));
            Assert.Equal(ScanIntervals.Standard | ScanIntervals.Actinic, device.GetIntervalsDue(DateTime.UtcNow.AddSeconds(61)));

            device.DeviceState = new DeviceState { State = DeviceStatus.Disconnected };
            Assert.Equal(ScanIntervals.None, device.GetIntervalsDue(DateTime.UtcNow.AddSeconds(61)));
        }
    }
}

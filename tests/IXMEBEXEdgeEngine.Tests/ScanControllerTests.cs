using System;
using System.Linq;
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

        private static DeviceScanInstructions Instructions(string key, params string[] ids) => new DeviceScanInstructions
        {
            Key = key, ServerDeviceId = "device-1", Scan = ids.Select(id => new ScanInstruction(id, ScanIntervals.Standard)).ToArray()
        };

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

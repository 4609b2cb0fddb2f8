using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine
{
    /// <summary>
    /// Gives each device the hub's <see cref="DeviceScanInstructions"/>, runs the scans that are due through
    /// <see cref="ScanRunnerFactory"/>, at most MaxScansInProgress at a time, and publishes their values as
    /// <see cref="DataValuePacket"/>s. A device whose SNMP scans all time out is marked disconnected
    /// (<see cref="DeviceConnectionUpdated"/>) and checked again; one still silent after DisconnectedDeviceGracePeriod is removed
    /// (<see cref="DeviceRemoved"/>). Keeps <see cref="ScanStatistics"/>.
    /// </summary>
    public class ScanController : BaseController
    {
        public static TimeSpan ScanCheckInterval { get; } = 1.Seconds();

        /// <summary>The instruction that checks whether a disconnected device answers again.</summary>
        public const string ReconnectCheck = "snmp;1.3.6.1.2.1.1.1.0";

        protected AsyncAutoResetEvent ScansChanged = new AsyncAutoResetEvent();

        private int _scansInProgress;
        private readonly HashSet<string> _checking = new HashSet<string>();

        public ScanController(ApplicationExitingToken applicationExitingToken, MessageBus bus, IIxmebexConfig config, DeviceRepository devices,
                              ScanRunnerFactory scanRunners, ScanStatistics statistics)
            : base(applicationExitingToken, bus)
        {
            Config = config;
            Devices = devices;
            ScanRunners = scanRunners;
            Statistics = statistics;

            Bus.Subscribe<ScanConfig>(scanConfig =>
            {
                var old = ScanConfig;
                ScanConfig = scanConfig;
                foreach (var device in Devices.GetDevices())
                    device.UpdateNextScanTimes(old, scanConfig);
                ScansChanged.Set();
            });
            Bus.Subscribe<DeviceScanInstructions>(SetInstructions);
        }

        public override string LoggerName => "Scan";

        protected IIxmebexConfig Config { get; }
        protected DeviceRepository Devices { get; }
        protected ScanRunnerFactory ScanRunners { get; }
        protected ScanStatistics Statistics { get; }
        protected ScanConfig ScanConfig { get; set; } = new ScanConfig();

        public int MaxScansInProgress => (Config.MaxScansInProgress ?? DefaultIxmebexConfig.Default.MaxScansInProgress.Value).MinimumValue(1);

        public TimeSpan GracePeriod => (Config.DisconnectedDeviceGracePeriod ?? DefaultIxmebexConfig.DisconnectedDeviceGracePeriod).Milliseconds();

        protected void SetInstructions(DeviceScanInstructions instructions)
        {
            if (!Devices.TryGetByKeyOrIP(instructions.KeyOrIp, out var device))
            {
                Logger.Warn($"Scan instructions for unknown device {instructions.KeyOrIp} ignored");
                return;
            }

            var datapoints = new List<DeviceDatapoint>();
            foreach (var instruction in (instructions.Scan ?? new ScanInstruction[0]).Consolidate())
            {
                var runner = ScanRunners.GetScanRunner(instruction.Id);
                if (runner == null)
                    Logger.Warn($"{device}: unsupported scan instruction {instruction.Id}");
                else
                    datapoints.Add(new DeviceDatapoint(device, instruction.Id, runner, instruction.Interval));
            }

            device.ServerDeviceId = instructions.ServerDeviceId;
            device.SetData(datapoints);
            Logger.Info($"{device}: monitoring {datapoints.Count} values ({instructions.ScanDefinitionFileName})");
            ScansChanged.Set();
        }

        protected override Task StartInternal()
        {
            RunTask("Scan", ScanLoop);

            return Task.FromResult(true);
        }

        private async Task ScanLoop()
        {
            while (!ApplicationExiting.IsCancellationRequested)
            {
                try
                {
                    StartDueScans();
                    CheckDisconnectedDevices();
                }
                catch (Exception ex)
                {
                    Logger.Error($"Failed starting scans: {ex.GetMessages()}");
                    Logger.Debug(ex);
                }

                await ScanCheckInterval.Or(ScansChanged).Or(ApplicationExiting).WaitAsync().ConfigureAwait(false);
            }
        }

        /// <summary>Starts the due scans, oldest first, while fewer than <see cref="MaxScansInProgress"/> run.</summary>
        public void StartDueScans()
        {
            Statistics.MaxScansInProgress = MaxScansInProgress;
            foreach (var due in Devices.GetDeviceScansDue().ToList())
            {
                if (Interlocked.Increment(ref _scansInProgress) > MaxScansInProgress)
                {
                    Interlocked.Decrement(ref _scansInProgress);
                    return;
                }

                due.Key.MarkScanStarted(due.Value);
                Task.Run(() => ScanDevice(due.Key, due.Value)).ContinueWith(scan =>
                {
                    if (scan.IsFaulted)
                        Logger.Error($"Scan of {due.Key} failed: {scan.Exception.GetMessages()}");
                    Interlocked.Decrement(ref _scansInProgress);
                    ScansChanged.Set();
                });
            }
        }

        protected async Task ScanDevice(Device device, ScanIntervals intervals)
        {
            var scanTime = DateTimeOffset.UtcNow;
            var datapoints = device.GetDatapoints(intervals).ToList();
            int snmpScans = 0, timeouts = 0;

            foreach (var datapoint in datapoints)
            {
                IEnumerable<ScannedData> values;
                try
                {
                    values = (await datapoint.ScanRunner.Execute(device, ApplicationExiting).ConfigureAwait(false))?.ToList();
                }
                catch (Exception ex)
                {
                    var error = ex.GetBaseException();
                    timeouts += error is SnmpTimeoutException ? 1 : 0;
                    values = new[] { new ScannedData { Id = datapoint.ScanInstructionId, DataType = "SnmpError", Data = error.Message } };
                }

                snmpScans += datapoint.ScanRunner is ISnmpScanRunner ? 1 : 0;
                datapoint.SetValue(values);
            }

            CountScan(device);

            if (snmpScans > 0 && timeouts == snmpScans)
            {
                await Disconnected(device).ConfigureAwait(false);
                return;
            }

            device.MarkScanCompleted(intervals, ScanConfig);

            var packet = new DataValuePacket
            {
                ServerDeviceId = device.ServerDeviceId,
                Interval = intervals,
                DataValues = datapoints.Select(x => new DataValue(x.ScanInstructionId, x.Value, scanTime)).ToList()
            };
            if (packet.DataValues.Any())
                await Bus.Publish(packet).ConfigureAwait(false);
        }

        private void CountScan(Device device)
        {
            lock (Statistics)
            {
                Statistics.TotalScansCount++;
                switch (device.GetCollectionEngineType())
                {
                    case CollectionEngineType.PELRARIO:
                        Statistics.LegacyIxmebexScanCount++;
                        break;
                    case CollectionEngineType.Onsite:
                        Statistics.OnsiteScanCount++;
                        break;
                    default:
                        Statistics.PrivilixIxmebexScanCount++;
                        break;
                }
            }
        }

        protected async Task Disconnected(Device device)
        {
            device.DeviceState = new DeviceState { State = DeviceStatus.Disconnected, InterruptionTime = DateTime.UtcNow, Retries = 0 };
            Logger.Warn($"{device} stopped answering");
            await Bus.Publish(new DeviceConnectionUpdated { Device = device }).ConfigureAwait(false);
        }

        /// <summary>
        /// Checks each disconnected device, one check at a time: one that answers again is connected and scanned at
        /// once; one silent for longer than <see cref="GracePeriod"/> is removed.
        /// </summary>
        public void CheckDisconnectedDevices()
        {
            foreach (var device in Devices.GetDevices(x => x.DeviceState.State == DeviceStatus.Disconnected))
            {
                lock (_checking)
                    if (!_checking.Add(device.Key))
                        continue;

                Task.Run(async () =>
                {
                    var answers = false;
                    try
                    {
                        var values = await ScanRunners.GetScanRunner(ReconnectCheck).Execute(device, ApplicationExiting).ConfigureAwait(false);
                        answers = values?.Any() == true;
                    }
                    catch (Exception ex)
                    {
                        device.DeviceState.Retries++;
                        Logger.Debug($"{device} still not answering: {ex.GetBaseException().Message}");
                    }

                    if (answers)
                    {
                        device.DeviceState = new DeviceState { State = DeviceStatus.Connected };
                        device.MarkScanRequired(device.GetAllIntervals());
                        Logger.Info($"{device} answers again");
                        await Bus.Publish(new DeviceConnectionUpdated { Device = device }).ConfigureAwait(false);
                        ScansChanged.Set();
                    }
                    else if (DateTime.UtcNow - device.DeviceState.InterruptionTime > GracePeriod && Devices.Remove(device))
                    {
                        Logger.Warn($"No longer tracking {device}: not answering since {device.DeviceState.InterruptionTime:u}");
                        await Bus.Publish(new DeviceRemoved { Device = device }).ConfigureAwait(false);
                    }
                }).ContinueWith(_ =>
                {
                    lock (_checking)
                        _checking.Remove(device.Key);
                });
            }
        }
    }
}

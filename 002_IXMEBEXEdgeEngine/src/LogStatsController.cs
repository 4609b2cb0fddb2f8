/*
 * Periodically logs engine health: process uptime and private memory, device and data point
 * counts, the scan job backlog and SNMP statistics. StartInternal starts one background loop that
 * runs until the exit token is cancelled, waiting one interval between reports. The interval
 * setting is re-read on every pass, and when it is not positive the loop still wakes at the
 * default interval but logs nothing.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;

namespace IXMEBEX.Edge.Engine
{
    public class LogStatsController : BaseController
    {
        /// <summary>
        /// A double, so the byte count divides without integer truncation: 157286400 bytes prints
        /// as 150.0MB.
        /// </summary>
        private const double MEGABYTES = 1024 * 1024;

        public LogStatsController(ApplicationExitingToken token, IIxmebexConfig config, DeviceRepository repository, AsyncSnmp snmp, MessageBus bus) : base(token, bus)
        {
            Config = config;
            Repository = repository;
            Snmp = snmp;
        }

        public override string LoggerName => "Stats";

        public IIxmebexConfig Config { get; }

        public DeviceRepository Repository { get; }

        public AsyncSnmp Snmp { get; }

        protected override Task StartInternal()
        {
            RunTask("Stats", async () =>
             {
                 using (var current = Process.GetCurrentProcess())
                 {
                     while (!ApplicationExiting.IsCancellationRequested)
                     {
                         // A null or zero setting fails the comparison and falls back to the
                         // default interval.
                         var interval = (Config.LogStatsInterval > 0 ? Config.LogStatsInterval.Value : DefaultIxmebexConfig.LogStatsInterval).Seconds();

                         // sleep
                         await interval.Or(ApplicationExiting).WaitAsync().ConfigureAwait(false);

                         // Checked after waking so that a wait ended by cancellation does not log
                         // one final report.
                         if (ApplicationExiting.IsCancellationRequested)
                         {
                             break;
                         }

                         if (Config.LogStatsInterval > 0)
                         {
                             // update our process object
                             current.Refresh();
                             Logger.Info($"Engine up {(DateTime.Now.Subtract(current.StartTime))} " +
                                         $"using {current.PrivateMemorySize64 / MEGABYTES:n1}MB memory");


                             var deviceStats = Repository.GetDeviceStats();
                             // Devices minus DevicesPending gives the devices that have scan
                             // instructions.
                             Logger.Info($"Monitoring {deviceStats.DataPoints} ({deviceStats.NullDataPoints} not yet scanned) values across {deviceStats.Devices - deviceStats.DevicesPending} " +
                                         $"({deviceStats.DevicesAllRawValues} devices have all raw values and {deviceStats.DevicesPending} devices have no scan instructions) devices of {deviceStats.Devices} discovered");

                             var scanStats = Repository.GetOverallScanStats(interval);
                             // Everything overdue counts as due now: 5 due, 2 never scanned and 1
                             // late give 8.
                             var count = scanStats.DueNow + scanStats.NeverScanned + scanStats.Due1MinuteAgo;
                             Logger.Info($"Scan jobs: {count} due now ({scanStats.NeverScanned} first scan, {scanStats.Due1MinuteAgo} more than a minute late); {scanStats.DueInInterval} due within {interval}");


                             Logger.Info($"SNMP: {Snmp.GetStats()}");
                         }
                     }
                 }

             });
            // Returns at once while the loop keeps running in the task started by RunTask.
            return Task.FromResult(true);
        }
    }
}

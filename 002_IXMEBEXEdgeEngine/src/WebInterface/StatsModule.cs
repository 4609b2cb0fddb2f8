/*
 * Serves two Nancy GET routes that report engine statistics. /stats combines device stats, scan
 * stats over a timeframe chosen by query, SNMP totals and a per-priority breakdown. /stats/snmp
 * adds a snapshot of pending SNMP requests in send-priority order, with times as local offsets.
 * Both respond through NegotiatedResponse with a view name and page title.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Engine.Communication;
using Nancy;
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Engine.WebInterface
{
	public class StatsModule : BaseModule
	{
		protected AsyncSnmp Snmp { get; }

		public StatsModule(AsyncSnmp snmp, DeviceRepository devices)
		{
			Snmp = snmp;
			Get["/stats"] = _ =>
			                {
				                var timeframe = TimeSpan.MinValue;
				                // The time query value is parsed as a TimeSpan such as 00:01:00; a
				                // missing or unparsable value falls back to 10 seconds.
				                if (!TimeSpan.TryParse(Request.Query["time"], out timeframe))
				                {
					                timeframe = TimeSpan.FromSeconds(10);
				                }

				                return NegotiatedResponse(new
				                {
					                DeviceStats = devices.GetDeviceStats(),
					                ScanStats = devices.GetOverallScanStats(timeframe),
					                Timeframe = timeframe,
					                SnmpStats = snmp.GetStats(),
					                SnmpQueuePriorityBreakdown = GetSnmpStats()
				                }, "stats", "PRIVILIX IXMEBEX - Stats");
			                };
			Get["/stats/snmp"] = _ =>
			                     {
				                     return NegotiatedResponse(new
				                     {
					                     SnmpStats = snmp.GetStats(),
					                     SnmpQueuePriorityBreakdown = GetSnmpStats(),
					                     SnmpQueue = snmp.PendingRequests.OrderBySendPriority().Select(x => new
					                     {
						                     SnmpRequestId = x.Value.SnmpRequestId,
						                     Target = x.Value.Target.Target,
						                     Priority = x.Value.Priority,
						                     SnmpRequestType = x.Value.SnmpRequestType,
						                     SnmpVersion = x.Value.Target.SnmpVersion,
						                     RequestedOid = x.Value.RequestedOid,
						                     Queued = new DateTimeOffset(x.Value.Queued.ToLocalTime()),
						                     SendStarted = x.Value.SendStarted == null ? (DateTimeOffset?)null : new DateTimeOffset(x.Value.SendStarted.Value.ToLocalTime()),
						                     Sent = x.Value.Sent == null ? (DateTimeOffset?)null : new DateTimeOffset(x.Value.Sent.Value.ToLocalTime()),
						                     RemainingTimeoutRetries = x.Value.RemainingTimeoutRetries,
						                     RemainingSnmpv3Retries = x.Value.RemainingSnmpv3Retries,
					                     })
				                     }, "stats_snmp", "PRIVILIX IXMEBEX - SNMP Queue");
			                };
		}

		private object GetSnmpStats()
		{
			// Reshapes the per-priority statistics into Priority and Details pairs; the true
			// argument is passed to ByPriority unchanged.
			return Snmp.GetStats().ByPriority(true).Select(x => new
			{
				Priority = x.Key,
				Details = x.Value
			});
		}
	}
}

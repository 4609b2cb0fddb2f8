/*
 * Serves the discovery page at /discovery as a negotiated response. The model holds the current
 * discovery stats and excluded endpoints from the shared GlobalStatus, and a second object gives
 * the view a running flag and a status text.
 */
using System;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.WebInterface
{
	public class DiscoveryModule : BaseModule
	{
		public DiscoveryModule(GlobalStatus globalStatus)
		{
			Get["/discovery"] = a =>
			{
				TimeSpan time = TimeSpan.MinValue;

				if (!TimeSpan.TryParse(Request.Query["time"], out time))
				{
					time = 10.Seconds();
				}

				// A run counts as running when stats exist and have no EndTime yet; with no stats,
				// the status text falls back to "Not Started".
				return NegotiatedResponse(
					new
					{
						stats = globalStatus.DiscoveryCurrentStats,
						excludedEndpoints = globalStatus.DiscoveryExcludedEndpoints
					},
					new
					{
						isrunning = (globalStatus.DiscoveryCurrentStats != default(DiscoveryStats)) && !globalStatus.DiscoveryCurrentStats.EndTime.HasValue,
						status = globalStatus.DiscoveryCurrentStats?.OverallStatus ?? "Not Started"
					},
					"discovery",
					"IXMEBEX Pulse - Discovery"
				);
			};
		}
	}
}

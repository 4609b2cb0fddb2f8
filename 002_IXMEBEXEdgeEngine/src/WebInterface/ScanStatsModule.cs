/*
 * Reports process memory and scan counters at /scanStats. Each request reads the current process
 * and calls the injected delegate for fresh ScanStatistics. It then returns memory in whole
 * megabytes alongside the scan counts. Any exception becomes a 500 error response that carries the
 * exception message.
 */
using System;
using System.Diagnostics;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using Nancy;

namespace IXMEBEX.Edge.Engine.WebInterface
{
	public class ScanStatsModule : BaseModule
	{
		public ScanStatsModule(EdgeEngine.UpdateScanStatisticsDelegate updateScanStatistics)
		{
			Get["/scanStats"] = a =>
			{
				try
				{
					Process proc = Process.GetCurrentProcess();
					// Called on every request, so the figures are current when the page loads.
					ScanStatistics scanStats = updateScanStatistics();
				
					// Byte counts are divided by 1024 twice and rounded, so 157,286,400 bytes
					// shows as 150. LegacyScans adds the legacy and onsite counts together.
					return NegotiatedResponse(
						new
						{
							Memory = new
							{
								WorkingSet = Math.Round(proc.WorkingSet64 / 1024d / 1024d),
								PrivateMemorySize = Math.Round(proc.PrivateMemorySize64 / 1024d / 1024d),
								VirtualMemorySize = Math.Round(proc.VirtualMemorySize64 / 1024d / 1024d),
								Threads = proc.Threads.Count
							},
							Scans = new
							{
								MaxInProgress = scanStats.MaxScansInProgress,
								MaxLegacyInProgress = scanStats.MaxScansInProgressLegacy,
								TotalScans = scanStats.TotalScansCount,
								PrivilixIxmebexScans = scanStats.PrivilixIxmebexScanCount,
								LegacyScans = scanStats.LegacyIxmebexScanCount + scanStats.OnsiteScanCount,
							}
						},
						"scanStats",
						"PRIVILIX IXMEBEX - Scan Stats"
					);
				}
				catch (Exception ex)
				{
					// The failure is reported in the response body, not thrown.
					return ErrorResponse(HttpStatusCode.InternalServerError, "Error loading scan stats: " + ex.Message);
				}
			};
		}
	}
}

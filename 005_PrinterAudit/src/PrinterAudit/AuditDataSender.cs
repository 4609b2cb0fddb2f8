/*
 * Runs the counter export for an audit record as one probe in the device-reading chain, passing on
 * only the SNMP session and the record. All other arguments except cancellation are unused, and
 * the probe always returns true.
 */
using System;
using IXMEBEX.Fallback.Onsite.Common.Models;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using System.Threading;
using System.Collections.Generic;

namespace PrinterAudit
{
	internal sealed class AuditDataSender : IDeviceProbe
	{
		private ILogger EventLogger;

		internal AuditDataSender(ILogger eventLogger)
		{
			this.EventLogger = eventLogger;
		}

		bool IDeviceProbe.TryReadDevice(IOnsiteSnmp snmp, string snmpReadCommunity, PrinterAuditData outputData, int timeout,
								   string lastKnownModelNumber, string[] targetedSuppliesOidArray, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> cachedData,
								   CancellationToken cancel)
		{
			try
			{
				// A cancelled run skips the export but still reports success.
				if (cancel.IsCancellationRequested)
				{
					EventLogger.Log(LogLevel.Info, "Task Cancelled.", Array.Empty<object>());
					return true;
				}
				if (outputData != null)
				{
					ToshibaAuditExporter.ExportCounterData(snmp, outputData);
				}
			}
			catch (Exception ex)
			{
				EventLogger.Log(LogLevel.Info, $"[WindowsDriverParser] - ParseAuditData Failed as - {ex}", Array.Empty<object>());
			}

			return true;
		}
	}

}

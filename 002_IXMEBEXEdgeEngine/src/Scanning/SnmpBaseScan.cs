/*
 * Abstract base for SNMP scans: it holds the SNMP socket and a queue priority that defaults to
 * Scan. It narrows the generic Device entry point to SnmpDevice before handing off to the
 * subclass's Execute overload.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.Scanning
{
	public abstract class SnmpBaseScan : IScanRunner, ISnmpScanRunner
	{
		/// <summary>
		/// Settable after construction, overriding the value given to the constructor.
		/// </summary>
		public SnmpQueuePriority Priority { get; set; }
		protected IAsyncSnmp SnmpSocket { get; }

		protected SnmpBaseScan(IAsyncSnmp snmpSocket, SnmpQueuePriority priority = SnmpQueuePriority.Scan)
		{
			SnmpSocket = snmpSocket;
			Priority = priority;
		}

		public Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken)
		{
			var snmpDevice = device as SnmpDevice;

			// Devices of any other type throw an ArgumentException that names the actual runtime
			// type.
			if (snmpDevice == null)
				throw new ArgumentException("device", $"Passed device is not {nameof(SnmpDevice)} ({device.GetType().Name})");

			return Execute(snmpDevice, cancellationToken);
		}

		protected abstract Task<IEnumerable<ScannedData>> Execute(SnmpDevice device, CancellationToken cancellation);
	}
}

/*
 * Adapts the generic scan-runner interface to SNMP devices: Execute accepts only an SnmpDevice,
 * and ScanDeviceAsync runs a new OnsiteSnmpScanner on a thread-pool task. That task watches a
 * token that is cancelled by the caller or after a fixed timeout.
 */
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using PrinterAudit;
namespace PrinterAudit
{
  public class SnmpScanRunner : IScanRunner, ISnmpScanRunner
  {
    private readonly IAsyncSnmp snmp;
    private SnmpQueuePriority priority = (SnmpQueuePriority) EmbeddedData.ReadInt32(11003);

    public SnmpScanRunner(IAsyncSnmp snmp) => this.snmp = snmp;

    public SnmpQueuePriority Priority
    {
      get => this.priority;
      set => this.priority = value;
    }

    public Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken)
    {
      SnmpDevice snmpDevice = device as SnmpDevice;
      // A device that is not SNMP throws ArgumentException straight away instead of returning a
      // faulted task.
      if (snmpDevice == null)
        throw new ArgumentException(EncodedStrings.DecodeString(33459));
      return this.ScanDeviceAsync(snmpDevice, cancellationToken);
    }

    public Task<IEnumerable<ScannedData>> ScanDeviceAsync(
      SnmpDevice device,
      CancellationToken cancellationToken)
    {
      return Task.Run<IEnumerable<ScannedData>>((Func<IEnumerable<ScannedData>>) (() =>
      {
        // The timeout starts when the task body runs, not when it is queued, and the linked token
        // is cancelled when either source is. The task's result can be null, because Scan returns
        // null on failure.
        CancellationTokenSource timeoutSource = new CancellationTokenSource(EmbeddedData.ReadInt32(12579));
        CancellationTokenSource linkedSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutSource.Token);
        return new OnsiteSnmpScanner(this.snmp, device).Scan(linkedSource.Token);
      }));
    }
  }
}

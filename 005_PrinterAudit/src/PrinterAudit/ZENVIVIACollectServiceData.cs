/*
 * Declares the callback that receives audit rows for an IP address, a disposable SNMP operation
 * that runs one request with communities and a timeout, and a probe that tries to read a device
 * into a PrinterAuditData row.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.Models;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace PrinterAudit
{
  public delegate void QueryResultsHandler(
    IPAddress ipAddress,
    PrinterAuditData[] queryResults);

  internal interface ISnmpOperation : IDisposable
  {
    object ExecuteRequest(
      IOnsiteSnmp onsiteSnmp,
      string snmpReadCommunity,
      string snmpWriteCommunity,
      int snmpTimeout);
  }

  internal interface IDeviceProbe
  {
    /// <summary>
    /// The result reports whether the read succeeded; the caller supplies the cache and the
    /// cancellation token.
    /// </summary>
    bool TryReadDevice(
      IOnsiteSnmp onsiteSnmp,
      string snmpReadCommunity,
      PrinterAuditData printerRow,
      int snmpTimeout,
      string lastKnownModelNumber,
      string[] targetedSuppliesOidArray,
      Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> cachedData,
      CancellationToken cancellationToken);
  }
}

using System.Collections.Generic;
using System.Text;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.Models;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace PrinterAudit
{
    // The fields of PrinterAuditCollector2, which no piece of the class holds: written from what the pieces read.
    public sealed partial class PrinterAuditCollector2
    {
        private readonly ILogger logger;
        private Encoding responseEncoding = Encoding.UTF8;

        internal PrinterAuditCollector2(ILogger logger)
        {
            this.logger = logger;
        }

        // No piece holds the probe's entry, and nothing creates this probe: the collector uses only its static parsers.
        bool IDeviceProbe.TryReadDevice(IOnsiteSnmp onsiteSnmp, string snmpReadCommunity, PrinterAuditData printerRow, int snmpTimeout, string lastKnownModelNumber, string[] targetedSuppliesOidArray, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> cachedData, CancellationToken cancellationToken)
        {
            throw new System.NotImplementedException();
        }
    }
}

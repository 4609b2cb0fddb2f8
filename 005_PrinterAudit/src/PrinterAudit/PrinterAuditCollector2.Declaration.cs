using System.Collections.Generic;
using System.Text;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.Models;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace PrinterAudit
{
    // The fields and constructor of PrinterAuditCollector2.
    public sealed partial class PrinterAuditCollector2
    {
        private readonly ILogger logger;
        private Encoding responseEncoding = Encoding.UTF8;

        internal PrinterAuditCollector2(ILogger logger)
        {
            this.logger = logger;
        }

        // Nothing creates this probe (the collector uses only its static parsers), so its entry is not implemented.
        bool IDeviceProbe.TryReadDevice(IOnsiteSnmp onsiteSnmp, string snmpReadCommunity, PrinterAuditData printerRow, int snmpTimeout, string lastKnownModelNumber, string[] targetedSuppliesOidArray, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> cachedData, CancellationToken cancellationToken)
        {
            throw new System.NotImplementedException();
        }
    }
}

using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using System.Text.RegularExpressions;
using DataConversion;
using IXMEBEX.Fallback.Onsite.Common.Models;
using Zenvivia.Printing.PrinterProcessors.StuffedCartridges;
using RuntimeDataFile = PrinterAudit.PrinterAuditHelpers.RuntimeDataFile;

namespace PrinterAudit
{
    // The collector's fields and its constructor, which restores the runtime data tables and lists the probes run on a printer.
    public sealed partial class PrinterAuditCollector
    {
        private static ILogger Log;
        private readonly IOnsiteSnmp onsiteSnmp;
        private readonly Dictionary<RuntimeDataFile, byte[]> EncodedCache;
        private readonly List<IDeviceProbe> Collectors;

        private int JobCount;
        private int errorLimit;
        private int maxFailures;
        private int defaultTimeout;
        private int retryDelay;
        private static Queue MappingQueue = new Queue();
        private Dictionary<string, object> AliasTable = new Dictionary<string, object>();
        private Hashtable ResultTable = new Hashtable();

        // The expression patterns, oids and markers below are hidden literals of the engine: they stay null, and code that
        // reaches them fails.
        private static readonly Regex NestedValuePattern;
        private static readonly Regex OidTableRegex;
        private static readonly Regex ArithmeticPattern;
        private static readonly Regex LiteralPattern;
        private static readonly Regex CounterOidRegex;
        private static readonly Regex TrailerRegex;
        private static readonly Regex InvalidValuePattern;
        private static readonly Regex ValidValuePattern;
        private static readonly string BaseOidPattern;
        private static readonly string DeviceOidPattern;
        private static readonly string EnabledValueMarker;
        private static readonly string EmptyValueMarker;

        public PrinterAuditCollector(IOnsiteSnmp onsiteSnmp, Dictionary<RuntimeDataFile, byte[]> encodedData, SerializableDictionary<string, StuffedCartridge> stuffedCartridges, ILogger logger)
        {
            this.onsiteSnmp = onsiteSnmp;
            Log = logger;
            this.EncodedCache = encodedData;
            RestorePageQueue(encodedData);
            RestoreCountTable(encodedData);
            RestoreVersion(encodedData);
            RestoreRevision(encodedData);
            RestoreLimit(encodedData);
            RestorePriority(encodedData);
            this.Collectors = new List<IDeviceProbe>
            {
                new AuditCollector(logger),
                new SnmpAuditProbe(logger),
                new AuditValueNormalizer(logger),
                new AuditDataCleaner(logger),
                new AuditProcessor(ref stuffedCartridges, logger),
            };
        }

        // Reads one oid for the overloads in PrinterAuditCollector.OidReads: the oid under the given prefix, or with a match value
        // the matching entry.
        private object ReadOidValue(string Oid, IOnsiteSnmp snmp, string ip, Hashtable fieldMap, string matchOid, int printerSid, AuditField? auditField, ref Dictionary<string, DataTable> data, ref PrinterAuditData printerAuditData, ref Dictionary<AuditField, bool> parseErrors, string[] indexes, CancellationToken token, out AuditExport.ScanValue snmpValue)
        {
            snmpValue = null;
            token.ThrowIfCancellationRequested();
            if (!string.IsNullOrEmpty(matchOid))
            {
                return ExtractOidValue(snmp, ip, Oid, matchOid);
            }
            snmpValue = snmp.GetEx(ip + Oid);
            return snmpValue?.Value;
        }

        public int Limit { get; set; }
        public int Priority { get; set; }
        public string Location { get; set; }
        public SerializableDictionary<string, string[]> PageMappings { get; set; }
        public int CriticalThreshold { get; set; }
        public int WarningThreshold { get; set; }
        public int DnsTimeout { get; set; }
        public int MinimumLevel { get; set; }
    }
}

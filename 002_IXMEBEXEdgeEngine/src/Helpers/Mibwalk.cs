/*
 * Walks the SNMP tree of one device from OID 1.3 and turns the result into a text report built
 * with the H1, H2, Bold, Bullet and Pre string helpers. RunAsync drives it: RunMibwalkAsync first
 * sets the shared state (ScanStartTime, Duration, Walk, _timedOut), then
 * GenerateMibwalkFileContents reads that state. The report therefore has to come after the walk.
 * Each scanned value becomes one "id (type) value" line through the static ToIxmebex4TextFormat
 * overloads, which print byte-like data as ASCII where possible and as hex otherwise. An SNMP
 * timeout is turned into a single error entry instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning;
using Lextm.SharpSnmpLib;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class Mibwalk
    {
        private static readonly Logger Logger = LogManager.GetLogger("Mibwalk");
        /// <summary>
        /// Compared against ObjectIdentifier values so that the OID 0.0 prints as "(null-oid) 0.0"
        /// instead of its plain encoding.
        /// </summary>
        private static readonly ObjectIdentifier NullOid = new ObjectIdentifier(new uint[] { 0, 0 });
        /// <summary>
        /// Root of the walk; starting at 1.3 takes in every OID below it.
        /// </summary>
        private readonly ObjectIdentifier BaseOid = new ObjectIdentifier("1.3");
        /// <summary>
        /// Set when the walk throws SnmpTimeoutException and cleared at the start of each run; the
        /// report reads it together with the cancellation token to mark the output as timed out.
        /// </summary>
        private bool _timedOut;

        public Mibwalk(SnmpDevice device, IAsyncSnmp socket)
        {
            Device = device;
            // Without a supplied socket a fresh AsyncSnmp is created, so Snmp is never null after
            // construction.
            Snmp = socket ?? new AsyncSnmp();
        }

        /// <summary>
        /// Stays unset until RunMibwalkAsync finishes; the report calls Walk.Count() and enumerates
        /// it, so it must not run before the walk.
        /// </summary>
        public IEnumerable<ScannedData> Walk { get; private set; }
        public TimeSpan Duration { get; private set; }
        public DateTimeOffset ScanStartTime { get; private set; }
        public SnmpDevice Device { get; }
        public IAsyncSnmp Snmp { get; }

        private string GenerateMibwalkFileContents(CancellationToken cancellationToken)
        {
            var sb = new StringBuilder();
            sb.AppendLine("pulse-mibwalk-v1");
            sb.AppendLine("");
            sb.AppendLine($"Mibwalk: {Device.IpAddress}".H1());
            sb.AppendLine("");
            sb.AppendLine("Discovery".H2());
            sb.AppendLine("");
            // When the device or its discovery info is missing, a single bold notice replaces the
            // whole bullet list.
            if (Device != null && Device.DiscoveryInfo != null)
            {
                sb.AppendLine($"{"EnterpriseNumbers".Bold()}: {string.Join(", ", Device.DiscoveryInfo.EnterpriseNumbers)}".Bullet());
                sb.AppendLine($"{"SysDescr".Bold()}: {Device.DiscoveryInfo.SysDescr}".Bullet());
                sb.AppendLine($"{"SysObjectID".Bold()}: {Device.DiscoveryInfo.SysObjectID}".Bullet());
                sb.AppendLine($"{"SysName".Bold()}: {Device.DiscoveryInfo.SysName}".Bullet());
                sb.AppendLine($"{"HrDeviceDescr".Bold()}: {Device.DiscoveryInfo.HrDeviceDescr}".Bullet());
                sb.AppendLine($"{"HrDeviceId".Bold()}: {Device.DiscoveryInfo.HrDeviceID}".Bullet());
                sb.AppendLine($"{"PrtGeneralName".Bold()}: {Device.DiscoveryInfo.PrtGeneralName}".Bullet());
                sb.AppendLine($"{"LocaleLanguage".Bold()}: {Device.DiscoveryInfo.LocaleLanguage}".Bullet());
                sb.AppendLine($"{"LocaleCharacterSet".Bold()}: {Device.DiscoveryInfo.LocaleCharacterSet}".Bullet());
                sb.AppendLine($"{"Additional Data".Bold()}:".Bullet());

                foreach (var item in Device.DiscoveryInfo.AdditionalData)
                {
                    sb.AppendLine($"{$"{item.Key.Bold()}: {item.Value}".IndentBullet()}");
                }
            }
            else
            {
                sb.AppendLine($"{"Device is not known to Pulse, so no discovery info available.".Bold()}");
            }

            sb.AppendLine("");
            sb.AppendLine("Minimum MIB-Walk Requirements for the Creation of MDFs".H2());

            if (Device != null && Device.WalkCriteria != null)
            {
                sb.AppendLine("");
                sb.AppendLine($"{"SysDescription".Bold()}: {Device.WalkCriteria.SysDescription}".Bullet());
                sb.AppendLine($"{"ifTable".Bold()}: {Device.WalkCriteria.InterfaceTable}".Bullet());
                sb.AppendLine($"{"prtLocalization".Bold()}: {Device.WalkCriteria.Localization}".Bullet());
                sb.AppendLine($"{"prtMarkerLifeCount".Bold()}: {Device.WalkCriteria.MarkerLifeCount}".Bullet());
                sb.AppendLine($"{"prtMarkerSupplies".Bold()}: {Device.WalkCriteria.MarkerSupplies}".Bullet());
                sb.AppendLine($"{"Private-Mib".Bold()}: {Device.WalkCriteria.PrivateMib}".Bullet());
                sb.AppendLine("");

                // Each failed criterion adds its own line. A missing sysDescr, ifTable,
                // prtMarkerSupplies or Private-Mib is an ERROR, while a missing prtLocalization or
                // prtMarkerLifeCount is only a WARNING.
                if (!Device.WalkCriteria.SysDescription)
                {
                    sb.AppendLine("ERROR: The SysDescritpion is missing. This Mib-Walk can't be used for MDFs!".Bullet());
                }
                if (!Device.WalkCriteria.InterfaceTable)
                {
                    sb.AppendLine("ERROR: The ifTable is missing. This Mib-Walk can't be used for MDFs!".Bullet());
                }
                if (!Device.WalkCriteria.Localization)
                {
                    sb.AppendLine("WARNING: The prtLocalization Table is missing. This Mib-Walk might still be usable for MDFs.".Bullet());
                }
                if (!Device.WalkCriteria.MarkerLifeCount)
                {
                    sb.AppendLine("WARNING: prtMarkerLifeCount is missing. This Mib-Walk might still be usable for MDFs.".Bullet());
                }
                if (!Device.WalkCriteria.MarkerSupplies)
                {
                    sb.AppendLine("ERROR: The prtMarkerSupplies Table is missing. This Mib-Walk can't be used for MDFs!".Bullet());
                }
                if (!Device.WalkCriteria.PrivateMib)
                {
                    sb.AppendLine("ERROR: The Private-Mib is missing. This Mib-Walk can't be used for MDFs!".Bullet());
                }
                // The success line needs all six flags, so a walk with only warnings gets neither
                // this line nor an error line.
                if (Device.WalkCriteria.SysDescription && Device.WalkCriteria.InterfaceTable && Device.WalkCriteria.Localization && Device.WalkCriteria.MarkerLifeCount && Device.WalkCriteria.MarkerSupplies && Device.WalkCriteria.PrivateMib)
                {
                    sb.AppendLine("All requirements are met. This Mib-Walk is valid for MDFs.".Bullet());
                }
            }
            else
            {
                sb.AppendLine("");
                sb.AppendLine("ERROR: MIB-Walk validation could not be performed.".Bullet());
            }

            sb.AppendLine("");
            sb.AppendLine("Stats".H2());
            sb.AppendLine($"{"Start".Bold()}: {ScanStartTime}".Bullet());
            // "(TIMED OUT)" is added when the token is cancelled at report time or the walk timed
            // out, so a cancellation that arrives after the walk still marks it.
            sb.AppendLine($"{"Duration".Bold()}: {Duration.TotalMilliseconds}ms".Bullet() + (cancellationToken.IsCancellationRequested || _timedOut ? $" {$"(TIMED OUT)".Bold()}" : string.Empty));
            sb.AppendLine($"{"Total OIDs".Bold()}: {Walk.Count()}".Bullet());
            sb.AppendLine("");
            sb.AppendLine("Settings".H2());
            sb.AppendLine($"{"SNMP Version".Bold()}: {Device?.SnmpEndpoint?.SnmpVersion}".Bullet());
            sb.AppendLine("");
            sb.AppendLine("Walk".H2());
            sb.AppendLine("");
            // Walk is enumerated again here after the count above, so every scanned entry appears
            // once in the preformatted block.
            sb.AppendLine(ToIxmebex4TextFormat(Walk).Pre());
            // The closing line uses the same condition as the duration suffix, so the two always
            // agree.
            sb.AppendLine(cancellationToken.IsCancellationRequested || _timedOut ? "Error Unsuccessful: Timed out".Bold() : "Successful End of Tree".Bold());

            return sb.ToString();
        }

        /// <summary>
        /// Joins the per-item lines, each ending in a newline; an empty walk gives an empty string.
        /// </summary>
        public static string ToIxmebex4TextFormat(IEnumerable<ScannedData> mibwalk)
        {
            var sb = new StringBuilder();
            foreach (var item in mibwalk)
            {
                sb.AppendLine(ToIxmebex4TextFormat(item));
            }
            return sb.ToString();
        }
        public static string ToIxmebex4TextFormat(ScannedData data)
        {
            string value = null;
            // OctetString and Opaque use their raw bytes, and strings are first encoded as UTF-8.
            // Int sequences are cast to bytes, which in the default unchecked context keeps the
            // low 8 bits, so 300 becomes 44.
            switch (data.Data)
            {
                case OctetString os:
                    value = ToAsciiOrHex(os.GetRaw());
                    break;
                case Opaque os:
                    value = ToAsciiOrHex(os.GetRaw());
                    break;
                case string str:
                    value = ToAsciiOrHex(Encoding.UTF8.GetBytes(str));
                    break;
                case IEnumerable<byte> arr:
                    value = ToAsciiOrHex(arr.ToArray());
                    break;
                case IEnumerable<int> arr:
                    value = ToAsciiOrHex(arr.Select(x => (byte)x).ToArray());
                    break;
                // Any OID other than 0.0 leaves value null and falls through to ApplyEncoding
                // below.
                case ObjectIdentifier oid:
                    if (oid.Equals(NullOid))
                    {
                        value = "(null-oid) 0.0";
                    }
                    break;
                // A missing value is shown by its declared type: "(zero-length)" for OctetString
                // or Opaque, "(null-oid) 0.0" for ObjectIdentifier. Any other type falls through
                // to ApplyEncoding.
                case null:
                    switch (data.DataType)
                    {
                        case "OctetString":
                        case "Opaque":
                            value = "(zero-length)";
                            break;
                        case "ObjectIdentifier":
                            value = "(null-oid) 0.0";
                            break;
                    }
                    break;
            }

            // Fallback for every case not handled above, such as integers, counters and non-null
            // OIDs.
            if (value == null)
            {
                value = data.ApplyEncoding(OctetStringEncoding.Ascii);
            }

            return buildLine(value);

            // Example: Id "1.3.6.1.2.1.1.5.0", DataType "OctetString" and bytes for "host1" give
            // "1.3.6.1.2.1.1.5.0 (octet string) host1".
            string buildLine(string v) =>
                data.Id +
                " (" +
                ToIxmebex4Type(data.DataType) +
                ") " +
                v;
        }

        /// <summary>
        /// Five type names get fixed labels and any other is only lowercased, so "TimeTicks"
        /// becomes "timeticks" and the timeout entry's "SnmpError" becomes "snmperror".
        /// </summary>
        private static string ToIxmebex4Type(string datatype) =>
        datatype switch
        {
            "OctetString" => "octet string",
            "Integer32" => "integer",
            "Counter32" => "counter",
            "Gauge32" => "gauge",
            "ObjectIdentifier" => "object identifier",
            _ => datatype.ToLower(),

        };

        private static string ToAsciiOrHex(byte[] raw)
        {
            // An empty array gets an explicit marker so the line does not end in blank text.
            if (raw.Length == 0)
            {
                return "(zero-length)";
            }
            // When the IsAscii check passes the bytes are written as text; otherwise they are
            // written as hex with a " (hex)" suffix.
            if (raw.IsAscii())
            {
                return CharacterEncoding.EncodeOctetString(raw, OctetStringEncoding.Ascii, null);
            }
            else
            {
                return $"{CharacterEncoding.EncodeOctetString(raw, OctetStringEncoding.Hex, null)} (hex)";
            }
        }

        private async Task RunMibwalkAsync(CancellationToken cancellationToken, ILogger logger = null)
        {
            ScanStartTime = DateTimeOffset.UtcNow;
            // Reset so that a timeout from an earlier run on this instance does not mark this one.
            _timedOut = false;

            var stopWatch = new Stopwatch();
            stopWatch.Start();

            logger?.Debug($"{Device.SnmpEndpoint}: TREE {BaseOid}");

            // The callback only logs each result as it arrives and does nothing when no logger is
            // passed; the collected results come back from Execute.
            var snmpScan = new SnmpTreeScan(Snmp, BaseOid, SnmpQueuePriority.Mibwalk)
            {
                ResultCallback = result =>
                {
                    logger?.Debug($"{result.Id} = {result.DataType}: {result.Data}");
                }
            };

            try
            {
                // Only SnmpTimeoutException is caught. Any other exception leaves this method and
                // RunAsync before Duration is set.
                Walk = await snmpScan.Execute(Device, cancellationToken).ConfigureAwait(false);
            }
            catch (SnmpTimeoutException ex)
            {
                Logger.Trace($"SNMP Timeout attempting MIB walk. {ex}");
                _timedOut = true;
                // The walk is replaced by one entry carrying the server message as Id and the
                // exception message as Data, so the report shows the error in the walk block.
                Walk = new[] { new ScannedData { Id = ex.ServerMessage, DataType = "SnmpError", Data = ex.Message } };
            }

            stopWatch.Stop();
            // Duration covers only the walk, not the later report generation.
            Duration = stopWatch.Elapsed;
            logger?.Debug($"{Device.SnmpEndpoint}: End of TREE. Total time {stopWatch.ElapsedMilliseconds}ms");
        }

        /// <summary>
        /// The same token goes to the walk and to the report, so the report can tell whether
        /// cancellation was requested at any point up to its own run.
        /// </summary>
        public async Task<string> RunAsync(CancellationToken cancellationToken, ILogger logger = null)
        {
            // Run the MIBWALK.
            await RunMibwalkAsync(cancellationToken, logger).ConfigureAwait(false);

            // Generate the file.
            return GenerateMibwalkFileContents(cancellationToken);
        }
    }
}

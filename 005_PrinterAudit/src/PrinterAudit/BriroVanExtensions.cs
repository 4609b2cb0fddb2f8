/*
 * Flattens audit export data into flat ScannedData readings and turns onsite SNMP results into
 * audit scan values. Device items yield their own readings first, then one reading per value in
 * each numbered subgroup item. The SNMP mapping takes its text decoder as a parameter, and
 * DecodeText is one such decoder. The enumerators are lazy, so nothing is read until the caller
 * iterates.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Engine.Communication;
using Lextm.SharpSnmpLib;

namespace PrinterAudit
{
    public static class BriroVanExtensions
    {
        /// <summary>
        /// A null device list yields no readings instead of throwing.
        /// </summary>
        public static IEnumerable<ScannedData> ToScannedData(this BriroVan.Engine.Data.BriroVanData auditData)
        {
            foreach (var item in (auditData.DevicesAsExportDataItems ?? Enumerable.Empty<AuditExport.ExportDataItem>()))
            {
                foreach (var result in item.ToScannedData())
                {
                    yield return result;
                }
            }
        }

        /// <summary>
        /// Top-level values keep their key as the Id. Null Values or SubGroups collections count as
        /// empty.
        /// </summary>
        public static IEnumerable<ScannedData> ToScannedData(this AuditExport.ExportDataItem dataItem)
        {

            foreach (var reading in (dataItem.Values ?? Enumerable.Empty<AuditExport.FieldPair>()))
            {
                yield return new ScannedData()
                {
                    Id = reading.Key.ToString(),
                    DataType = "standard",
                    Data = reading.Value,
                };
            }

            foreach (var group in (dataItem.SubGroups ?? Enumerable.Empty<AuditExport.ChildPair>()))
            {
                // When Items is null, the lifted comparison with null is false, so the loop is
                // skipped.
                for (int i = 0; i < group.Items?.Count; i++)
                {
                    foreach (var groupReading in (group.Items[i].Values ?? Enumerable.Empty<AuditExport.FieldPair>()))
                    {
                        yield return new ScannedData()
                        {
                            Id = string.Format("{0}_{1}_{2}", group.Key, i, groupReading.Key),
                            DataType = "standard",
                            Data = groupReading.Value,
                        };
                    }
                }
            }
        }

        // One SNMP result as an onsite engine reads it, its text decoded by decode (the engine's OnsiteSnmpWrapper and
        // this engine's OnsiteSnmpScanner both map their results here).
        public static AuditExport.ScanValue ToSnmpValue(SnmpResult result, Encoding localEncoding, AppendedLogger log, bool getNext, System.Func<byte[], Encoding, string> decode)
        {
            if (result == null)
                throw new System.ArgumentNullException(nameof(result), "Empty SnmpResult");

            // Type and ObjectIdentifier are set before any early return, so timeout results still
            // carry them. With getNext the response OID is used, falling back to the requested
            // one.
            var outOid = result.RequestedOid?.ToString();
            var value = new AuditExport.ScanValue
            {
                Type = result.ResultType.Equals(SnmpType.ObjectIdentifier) ? result.Result.ToString().Trim('.') : result.ResultType.ToString(),
                ObjectIdentifier = getNext ? result.ResponseOid?.ToString() ?? outOid : outOid,
            };

            // A timeout gives an empty string, while the no-value SNMP types below give null, so
            // callers can tell them apart.
            if (result is SnmpErrorResult && ((SnmpErrorResult)result).Exception is SnmpTimeoutException)
            {
                value.Value = string.Empty;
                return value;
            }

            switch (result.ResultType)
            {
                case SnmpType.EndMarker:
                case SnmpType.Null:
                case SnmpType.EndOfMibView: // OID not increasing (possibly you used GET instead of GET NEXT or reached the end of the mib including +/-2 branches)
                case SnmpType.NoSuchInstance: // Unknown value by your agent (maybe you requested a wrong OID?)
                case SnmpType.NoSuchObject: // Unknown OID by your agent (maybe you requested a wrong OID?)
                    value.Value = null;
                    break;

                case SnmpType.OctetString:
                case SnmpType.ObjectIdentifier:
                    value.Type = result.ResultType.ToString();
                    // If the result does not parse as octet data, Value and ValueByte are left
                    // unassigned.
                    if (OctetStringData.TryParse(result.Result, out OctetStringData o))
                    {
                        value.ValueByte = (byte[])o;
                        value.Value = decode(value.ValueByte, localEncoding);
                    }
                    break;

                default:
                    value.Type = result.ResultType.ToString();
                    value.Value = result.Result.ToString();
                    break;
            }

            // Checking the trace level first avoids building the message when tracing is off.
            if (log.IsTraceEnabled)
                log.Trace($"Onsite SNMP processed result for Request[{(getNext ? "GETNEXT" : "GET")}:{outOid}] => {value.Value}");
            return value;
        }

        internal static string DecodeText(byte[] data, Encoding encoding)
        {
            if (data == null)
            {
                return null;
            }

            // When the first two bytes are 0xEF 0xBB, 5 bytes are skipped. If there are at least 8
            // bytes and 0xEF 0xBB also appears at index 5, 8 bytes are skipped instead. A 4-byte
            // input skips past its end and decodes to an empty string.
            if (data.Length >= 4 && data[0] == 0xEF && data[1] == 0xBB)
            {
                int offset = data.Length >= 8 && data[5] == 0xEF && data[6] == 0xBB ? 8 : 5;
                return encoding.GetString(data.Skip(offset).ToArray());
            }

            return encoding.GetString(data);
        }
    }
}

/*
 * Reads a printer's identifying SNMP string, matches it against an ordered queue of regex-keyed
 * lookup rows, and evaluates comma-separated expression lists to fill audit data. ReadPrinterAudit
 * reads the base OID and passes the value to FindMatchingOids; if the read fails or no row
 * matches, it falls back to the device OID. FindMatchingOids walks MappingQueue in order and
 * accepts a row only when all of its indicator expressions agree. It can then swap in a more
 * specific AliasTable row and records the chosen pattern in paData. TryQueryAuditField tries one
 * field's expressions until one gives a usable value, and SplitAuditFields partitions field ids by
 * numeric range into a top-level set and two subgroups.
 */
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using Snmp;
using AuditExport;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace PrinterAudit
{
    public sealed partial class PrinterAuditCollector : IDisposable
    {
        /// <summary>
        /// Returns the raw string that was read, not the matched row. FindMatchingOids is called
        /// for its writes into printerAudit and to decide on the fallback. errorLimit is passed in
        /// its deviceType position.
        /// </summary>
        public string ReadPrinterAudit(IOnsiteSnmp snmp, ref Dictionary<string, DataTable> lookupTablesinfo, ref PrinterAuditData printerAudit, ref Dictionary<AuditField, bool> printerCountersUsingGetNext, CancellationToken ct)
        {
            string result = null;
            ScanValue onsiteSnmpValue = null;
            try
            {
                // Exceptions are swallowed, so a failed read leaves result null and leads into the
                // fallback.
                onsiteSnmpValue = snmp.Get(BaseOidPattern);
                if (onsiteSnmpValue != null)
                {
                    result = (string)onsiteSnmpValue.Value;
                }
            }
            catch
            {
            }
            // Because of short-circuiting, FindMatchingOids runs only for a non-empty value other
            // than the listed marker strings. A null from it (no row, indicators disagree, or the
            // host check rejects) also triggers the device OID read.
            if (onsiteSnmpValue == null || (string.IsNullOrEmpty(result) || (result == "SyntaxError" || result == "notWritable" || result == "Null" || this.FindMatchingOids(result, snmp, null, this.errorLimit, ref lookupTablesinfo, ref printerAudit, ref printerCountersUsingGetNext, EmbeddedData.ReadInt32(1243) != 0, ct) == null)))
            {
                try
                {
                    // If this read throws or returns null, result keeps the base value, even a
                    // marker such as "SyntaxError".
                    onsiteSnmpValue = snmp.Get(DeviceOidPattern);
                    if (onsiteSnmpValue != null)
                    {
                        result = (string)onsiteSnmpValue.Value;
                    }
                }
                catch
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Uses the same base-then-device order as ReadPrinterAudit, but both OIDs are prefixed
        /// with ifc and the base read uses GetEx. Validity is judged by InvalidValuePattern and
        /// ValidValuePattern rather than by a matching lookup row.
        /// </summary>
        private static string ReadStringWithFallback(IOnsiteSnmp snmp, string ifc)
        {
            string result = null;
            ScanValue onsiteSnmpValue = null;
            try
            {
                onsiteSnmpValue = snmp.GetEx(ifc + BaseOidPattern);
                if (onsiteSnmpValue != null)
                {
                    // The "as" cast turns a non-string value into null, which triggers the
                    // fallback instead of throwing.
                    result = (onsiteSnmpValue.Value as string);
                }
            }
            catch
            {
            }
            if (result == null || (InvalidValuePattern.IsMatch(result) || !ValidValuePattern.IsMatch(result) || result == "SyntaxError" || result == "notWritable"))
            {
                try
                {
                    onsiteSnmpValue = snmp.Get(ifc + DeviceOidPattern);
                    if (onsiteSnmpValue == null)
                    {
                        // A null fallback response discards the invalid base value. An exception
                        // thrown here instead leaves the invalid base value in result.
                        result = null;
                    }
                    else
                    {
                        result = (string)onsiteSnmpValue.Value;
                    }
                }
                catch
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Partitions by integer value. Below 120, 130–134 and 140 are appended to the caller's
        /// otherAuditFields. 120–129, 135–139 and 141–147 go to the aliasUEDashboard subgroup, and
        /// 151–159 to fieldCopies. 148–150 and anything above 159 stay top-level. Example: {5, 125,
        /// 152, 200} gives top {5, 200}, dashboard {125} and copies {152}.
        /// </summary>
        public static PrinterAuditData SplitAuditFields(AuditField[] fields, List<AuditField> otherAuditFields)
        {
            List<AuditField> list = new List<AuditField>();
            List<AuditField> list2 = new List<AuditField>();
            List<AuditField> list3 = new List<AuditField>();
            foreach (AuditField auditField in fields)
            {
                if ((int)auditField < 120 || ((int)auditField >= 130 && (int)auditField <= 134) || (int)auditField == 140)
                {
                    otherAuditFields.Add(auditField);
                }
                else if ((int)auditField <= 147)
                {
                    list.Add(auditField);
                }
                else if ((int)auditField >= 151 && (int)auditField <= 159)
                {
                    list2.Add(auditField);
                }
                else
                {
                    list3.Add(auditField);
                }
            }
            List<AuditField> list4 = new List<AuditField>();
            // otherAuditFields may already hold entries from the caller, and those also land in
            // the top-level set, ahead of the leftover fields.
            list4.AddRange(otherAuditFields);
            list4.AddRange(list3);
            PrinterAuditData printerAuditData = new PrinterAuditData(list4.ToArray());
            // Each subgroup is added only when non-empty, as a one-element array.
            if (list.Count > 0)
            {
                printerAuditData.SubGroups.Add(AuditGroup.aliasUEDashboard, new PrinterAuditData[]
                {
                    new PrinterAuditData(list.ToArray())
                });
            }
            if (list2.Count > 0)
            {
                printerAuditData.SubGroups.Add(AuditGroup.fieldCopies, new PrinterAuditData[]
                {
                    new PrinterAuditData(list2.ToArray())
                });
            }
            return printerAuditData;
        }

        public static string FormatAuditValue(int blockDeviceIp, string configUrl)
        {
            string result = "";
            if (blockDeviceIp != 0)
            {
                if (!string.IsNullOrEmpty(configUrl))
                {
                    if (configUrl.Equals("IDX"))
                    {
                        result = "http://IXMEBEX_DEVICE" + blockDeviceIp.ToString() + "/telem/telem";
                    }
                    else
                    {
                        result = "http://0.0.0." + blockDeviceIp.ToString() + "/telem/telem";
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// key is a comma-separated list of expressions tried left to right, and the loop stops at
        /// the first one that still has a value after stripping and normalization. It returns null
        /// when every expression fails.
        /// </summary>
        private object TryQueryAuditField(IOnsiteSnmp snmp, int deviceType, ref Dictionary<string, DataTable> lookupTablesinfo, ref Dictionary<AuditField, bool> printerCountersUsingGetNext, Hashtable supportedFields, ref PrinterAuditData paData, string deviceIp, string[] lookupTable, AuditField field, string key, CancellationToken ct)
        {
            string[] array = Regex.Split(key, ",");
            object obj = null;
            int j = 0;
            while (j < array.Length)
            {
                string eventName = array[j];
                Log.Log(LogLevel.Events, string.Format("FetchDataFromFeGroups from '" + snmp.IPAddress?.ToString() + "' for field #{0} as '{1}'", field.ToString(), eventName), new object[0]);
                try
                {
                    obj = this.Evaluate(eventName, snmp, deviceIp, supportedFields, deviceType, new AuditField?(field), ref lookupTablesinfo, ref paData, ref printerCountersUsingGetNext, lookupTable, ct);
                    // If this strip call throws, obj keeps Evaluate's unstripped value, which
                    // still goes on to normalization below.
                    obj = SnmpValueConverter.StripMicroFocusTextModifierChars(obj, EmbeddedData.ReadInt32(1323));
                }
                catch (Exception)
                {
                }
                if (obj != null)
                {
                    // Normalization can set obj to null through the ref argument, and then the
                    // next expression is tried.
                    PrinterAuditHelpers.NormalizeStringValue(deviceIp, PrinterAuditHelpers.GetAuditFieldType(field), ref obj);
                    if (obj != null)
                    {
                        Log.Log(LogLevel.Events, string.Format("FetchDataFromFeGroups from '" + snmp.IPAddress?.ToString() + "' for field #{0} FOUND! ({1}, and written to file using key {2})", field.ToString(), obj != null ? obj.ToString() : "null", eventName), new object[0]);
                        break;
                    }
                }
                j++;
            }
            return obj;
        }

        /// <summary>
        /// Each MappingQueue entry is an object pair of a Regex and a string[] lookup row. The
        /// first entry whose regex matches and whose row passes the indicator check wins, and
        /// rejected matches fall through to later entries. Any exception is logged with its stack
        /// trace and yields null.
        /// </summary>
        private string[] FindMatchingOids(string requestedString, IOnsiteSnmp snmp, string deviceIp, int deviceType, ref Dictionary<string, DataTable> lookupTablesinfo, ref PrinterAuditData paData, ref Dictionary<AuditField, bool> printerCountersUsingGetNext, bool shouldParseFailures, CancellationToken ct)
        {
            try
            {
                foreach (object[] array in MappingQueue)
                {
                    if (((Regex)array[0]).IsMatch(requestedString))
                    {
                        string[] lookupRow = (string[])array[1];
                        // This is written before the indicator check. If this row is rejected and
                        // no later row qualifies, paData keeps this pattern. The stored text is
                        // the regex with "(.*?)" and "(.+)" removed, encoded with Encoding.Default
                        // and then base64.
                        paData[AuditField.aliasCurrentSupplyLookup] = Convert.ToBase64String(Encoding.Default.GetBytes(((Regex)array[0]).ToString().Replace("(.*?)", "").Replace("(.+)", "")));
                        string lookupIdIndic = lookupRow[PrinterAuditHelpers.IndexOfAuditField(AuditField.supplyLookupIndic)];
                        if (lookupIdIndic != null)
                        {
                            string[] array3 = Regex.Split(lookupIdIndic, ",");
                            object[] array4 = new object[array3.Length];
                            bool mismatch = false;
                            // Evaluation stops at the first null, which rejects the row. Non-null
                            // results are trimmed so that whitespace differences do not count.
                            for (int j = 0; j < array4.Length && !mismatch; j++)
                            {
                                array4[j] = this.Evaluate(array3[j], snmp, deviceIp, null, deviceType, null, ref lookupTablesinfo, ref paData, ref printerCountersUsingGetNext, lookupRow, ct);
                                if (array4[j] == null)
                                {
                                    mismatch = true;
                                }
                                else
                                {
                                    array4[j] = array4[j].ToString().Trim();
                                }
                            }
                            // Comparing each value to its neighbour requires all of them to be
                            // equal. For example, " 3" and "3" pass, but "3" and "4" reject the
                            // row. A single expression only needs a non-null value.
                            for (int k = 0; k < array4.Length - 1 && !mismatch; k++)
                            {
                                if (!array4[k].Equals(array4[k + 1]))
                                {
                                    mismatch = true;
                                }
                            }
                            if (mismatch)
                            {
                                continue;
                            }
                        }
                        // Only when shouldParseFailures is set does the row get refined from
                        // AliasTable and checked against the downloaded page.
                        if (shouldParseFailures)
                        {
                            string lookupIdEventLog = lookupRow[PrinterAuditHelpers.IndexOfAuditField(AuditField.supplyLookupEventLog)];
                            if (lookupIdEventLog != null)
                            {
                                string[] array5 = Regex.Split(lookupIdEventLog, ",");
                                foreach (string text in array5)
                                {
                                    object obj = this.Evaluate(text, snmp, deviceIp, null, deviceType, null, ref lookupTablesinfo, ref paData, ref printerCountersUsingGetNext, lookupRow, ct);
                                    if (obj != null)
                                    {
                                        // Every "(.*?)" in the regex text becomes the evaluated
                                        // value plus ".(.*)". For example, "abc(.*?)" with value 5
                                        // gives "abc5.(.*)". The first key found in AliasTable
                                        // replaces both the row and the stored pattern; otherwise
                                        // the original row is kept.
                                        string indexKey = array[0].ToString().Replace("(.*?)", obj.ToString() + ".(.*)");
                                        if (this.AliasTable.ContainsKey(indexKey))
                                        {
                                            lookupRow = (string[])this.AliasTable[indexKey];
                                            paData[AuditField.aliasCurrentSupplyLookup] = Convert.ToBase64String(Encoding.Default.GetBytes(indexKey));
                                            break;
                                        }
                                    }
                                }
                            }
                            // ReadPrinterAudit passes a null deviceIp, so this check applies on
                            // that path for OIDs under the given prefix.
                            if (string.IsNullOrEmpty(deviceIp))
                            {
                                if (requestedString.StartsWith(".1.3.6.1.4.1.236.11.5.11.53.8.1."))
                                {
                                    string leftoverFileData = "Device " + snmp.IPAddress.ToString();
                                    string pageText = null;
                                    bool downloadFailed = false;
                                    try
                                    {
                                        Log.Log(LogLevel.Events, string.Format("FindSupplyRegexGroup: Checking leftoverFileData from network {0}", leftoverFileData), new object[0]);
                                        // Downloads text for the "Device <ip>" string using
                                        // DnsTimeout. If that throws, the download is retried with
                                        // ".xml" appended.
                                        pageText = this.ResolveHostName(leftoverFileData);
                                    }
                                    catch (Exception)
                                    {
                                        try
                                        {
                                            Log.Log(LogLevel.Events, string.Format("FindSupplyRegexGroup: Retry using leftoverFileData from network {0}", leftoverFileData + ".xml"), new object[0]);
                                            pageText = PrinterAuditHelpers.DownloadPageText(leftoverFileData + ".xml", this.DnsTimeout);
                                        }
                                        catch (Exception)
                                        {
                                            downloadFailed = true;
                                        }
                                    }
                                    // Page text containing the listed host name, compared
                                    // case-insensitively, rejects the row. Other non-empty text
                                    // lets it through. Empty text also passes, unless it is empty
                                    // because both downloads threw, which returns null.
                                    if (!string.IsNullOrEmpty(pageText))
                                    {
                                        if (pageText.ToLower().Contains("hpcloudservices.com"))
                                        {
                                            Log.Log(LogLevel.Errors, string.Format("GetSupplyData: Device {0} Exists in the leftover file for requested string {1} but it's prohibited now", snmp.IPAddress, requestedString), new object[0]);
                                            return null;
                                        }
                                        Log.Log(LogLevel.Errors, string.Format("GetSupplyData: Device {0} Exists in the leftover file", snmp.IPAddress), new object[0]);
                                    }
                                    else
                                    {
                                        if (downloadFailed)
                                        {
                                            Log.Log(LogLevel.Errors, string.Format("GetSupplyData: Device {0} has no allowing record in leftover file for requested string {1}.. Returning NULL !!!!!", snmp.IPAddress, requestedString), new object[0]);
                                            return null;
                                        }
                                        Log.Log(LogLevel.Errors, string.Format("GetSupplyData: Device {0} doesn't Exist in the leftover file", snmp.IPAddress), new object[0]);
                                    }
                                }
                            }
                        }
                        // This may be the AliasTable row chosen above rather than the queue
                        // entry's own row.
                        return lookupRow;
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                Log.Log(LogLevel.Errors, "FindSupplyRegexGroup: Exception " + snmp.IPAddress?.ToString() + " " + ex.StackTrace, new object[0]);
                return null;
            }
        }

        /// <summary>
        /// Performs no resolution of its own. It only downloads page text for the given string with
        /// DnsTimeout, and exceptions propagate to the caller's retry logic.
        /// </summary>
        private string ResolveHostName(string ip)
        {
            return PrinterAuditHelpers.DownloadPageText(ip, this.DnsTimeout);
        }
    }
}

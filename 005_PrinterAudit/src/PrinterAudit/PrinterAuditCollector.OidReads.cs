/*
 * Reads printer data over SNMP and runs parallel scans of a list of addresses. The column fillers
 * first read a value column named "v" into a shared DataTable, then read each dot-separated column
 * index, either in full or only for the rows the value column returned. ExtractOidValue turns a
 * raw byte reply into colon-separated hex pairs and hands them to PrinterAuditCollector2 helpers,
 * which find and decode a matching entry. BuildOidTable expands MappingQueue entries into a
 * dictionary keyed by OID text. ScanAddresses keeps at most Limit AuditWorker instances running
 * and gives each freed event slot to the next address as soon as it signals.
 */
using DataConversion;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Text;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Helpers;
using IXMEBEX.Fallback.Onsite.Common.Models;
using IXMEBEX.Edge.Common;
using IXMEBEX.Fallback.Onsite.Common;

namespace PrinterAudit
{
    public sealed partial class PrinterAuditCollector : IDisposable
    {
        /// <summary>
        /// Reads the table rooted at Identifier.s into dataTable. The value column goes in as "v"
        /// using Identifier.valueType, and each integer in Identifier.col goes in as "c" plus that
        /// index with no value type. Nothing is read unless both col and v are set, and tokens that
        /// are not integers are skipped.
        /// </summary>
        private void FillEntireColumns(IOnsiteSnmp snmp, string ip, DataTable dataTable, ObjectDocument oid, CancellationToken token)
        {
            string strSeed = oid.Identifier.s;
            int index = int.MaxValue;

            if (oid.Identifier.col != null && oid.Identifier.v != null)
            {
                // For example, "2.5.7" gives indexes 2, 5 and 7, read from s+"2", s+"5" and s+"7"
                // into columns c2, c5 and c7.
                string[] cols = oid.Identifier.col.Split(new char[] { '.' });
                if (int.TryParse(oid.Identifier.v, out index))
                {
                    List<int> v = snmp.GetEntireColumn(strSeed + index.ToString(), ip, ref dataTable, "v", oid.Identifier.valueType, token);
                }

                foreach (string selcol in cols)
                {
                    if (int.TryParse(selcol, out index))
                    {
                        List<int> v = snmp.GetEntireColumn(strSeed + index.ToString(), ip, ref dataTable, "c" + index.ToString(), null, token);
                    }
                }
            }
        }

        /// <summary>
        /// Only the value column is read in full here. The row list k it returns then limits which
        /// rows GetSelectiveColumn reads for each index in Identifier.col. These columns are named
        /// by the bare index, without the "c" prefix.
        /// </summary>
        private void FillSelectiveColumns(IOnsiteSnmp snmp, string ip, DataTable dataTable, ObjectDocument oid, CancellationToken token)
        {
            string strSeed = oid.Identifier.s;
            int index = int.MaxValue;

            if (oid.Identifier.col != null && oid.Identifier.v != null)
            {
                string[] cols = oid.Identifier.col.Split(new char[] { '.' });
                List<int> k = null;
                if (int.TryParse(oid.Identifier.v, out index))
                {
                    k = snmp.GetEntireColumn(strSeed + index.ToString(), ip, ref dataTable, "v", oid.Identifier.valueType, token);
                }

                // k stays null when v is not an integer. The other columns are read only when the
                // value column returned more than one row, so zero or one row means nothing else
                // is fetched.
                if (k != null)
                {
                    if (k.Count > 1)
                    {
                        foreach (string selcol in cols)
                        {
                            if (int.TryParse(selcol, out index))
                            {
                                snmp.GetSelectiveColumn(strSeed + index.ToString(), ip, index.ToString(), ref dataTable, k, token);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Convenience overload that passes true for toAscii.
        /// </summary>
        private object ReadOidValue(string Oid, IOnsiteSnmp snmp, string ip, Hashtable fieldMap, int printerSid, AuditField? auditField, ref Dictionary<string, DataTable> data, ref PrinterAuditData printerAuditData, ref Dictionary<AuditField, bool> parseErrors, string[] indexes, CancellationToken token)
        {
            return ReadOidValue(Oid, snmp, ip, fieldMap, true, printerSid, auditField, ref data, ref printerAuditData, ref parseErrors, indexes, token);
        }

        /// <summary>
        /// Forwards to the overload that takes a string and an out ScanValue, passing null for that
        /// string and discarding the returned ScanValue.
        /// </summary>
        private object ReadOidValue(string Oid, IOnsiteSnmp snmp, string ip, Hashtable fieldMap, bool toAscii, int printerSid, AuditField? auditField, ref Dictionary<string, DataTable> data, ref PrinterAuditData printerAuditData, ref Dictionary<AuditField, bool> parseErrors, string[] indexes, CancellationToken token)
        {
            AuditExport.ScanValue snmpValue = null;
            return ReadOidValue(Oid, snmp, ip, fieldMap, (string)null, printerSid, auditField, ref data, ref printerAuditData, ref parseErrors, indexes, token, out snmpValue);
        }

        /// <summary>
        /// Reads ip+oid with GetEx, renders the reply bytes as colon-separated hex pairs, and
        /// returns ParseBits for the first entry equal to matchOid, ignoring case. Any exception
        /// gives null.
        /// </summary>
        private object ExtractOidValue(IOnsiteSnmp snmp, string ip, string oid, string matchOid)
        {
            try
            {
                string expected = "";
                if (!string.IsNullOrEmpty(matchOid))
                    expected = matchOid.ToUpper();
                AuditExport.ScanValue result = snmp.GetEx(ip + oid);

                List<string> values = new List<string>();
                string strResult = "";
                if (!string.IsNullOrEmpty(ip))
                {
                    // For addresses containing FallbackConstants.NETWORK, the bytes are decoded as
                    // text with the SNMP encoding. Only two-character tokens between colons are
                    // kept, each followed by a colon.
                    if (ip.Contains(FallbackConstants.NETWORK))
                    {
                        strResult = snmp.LocalEncoding.GetString(result.ValueByte);
                        string[] hex = strResult.Split(new char[] { ':' });
                        strResult = "";
                        foreach (string h in hex)
                        {
                            if (h.Length == 2)
                                strResult += h + ":";
                        }
                        strResult = strResult.Trim();
                    }
                    else
                    {
                        // BitConverter turns bytes 0x0A,0xFF into "0A-FF", which then becomes
                        // "0A:FF".
                        strResult = BitConverter.ToString(result.ValueByte);
                        strResult = strResult.Replace("-", ":");
                    }
                }
                else
                {
                    strResult = BitConverter.ToString(result.ValueByte);
                    strResult = strResult.Replace("-", ":");
                }
                // The pattern is greedy and case-sensitive, so "0A:FF" is a single match and only
                // uppercase hex pairs are found.
                Regex rx = new Regex("[0-9A-F]{2}(:[0-9A-F]{2})*");
                Match match = rx.Match(strResult);
                if (match.Success)
                {
                    values.Add(match.Value);
                    while (match.NextMatch().Success)
                    {
                        match = match.NextMatch();
                        values.Add(match.Value);
                    }
                }
                // When no pair matched, values is empty and this index throws, which the outer
                // catch turns into a null result.
                if (values[values.Count - 1].ToUpper().Equals(FallbackConstants.OCTET))
                {
                    values.RemoveAt(values.Count - 1);
                }

                int i = 0;
                int start = 0;
                int end = 0;
                // ComputePageRange sets i, start and end before the first comparison and moves
                // them on after each miss. If it throws, the search stops and null is returned.
                PrinterAuditCollector2.ComputePageRange(ref values, ref i, ref start, ref end);
                while (i < values.Count && end < values.Count)
                {
                    if (expected.Equals(values[i].ToUpper()))
                    {
                        return PrinterAuditCollector2.ParseBits(values, i, start);
                    }
                    try
                    {
                        PrinterAuditCollector2.ComputePageRange(ref values, ref i, ref start, ref end);
                    }
                    catch
                    {
                        break;
                    }
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Each MappingQueue entry holds OID text at [0] and a string[] at [1]. The text is split
        /// by FallbackConstants.COMMA, and every even-positioned piece (0, 2, 4 and so on) produces
        /// its own key mapped to that string[].
        /// </summary>
        private static Dictionary<string, object> BuildOidTable()
        {
            var classicOids = new Dictionary<string, object>();
            foreach (object[] value in MappingQueue)
            {
                try
                {
                    string[] priorityOidValues = Regex.Split(value[0].ToString(), FallbackConstants.COMMA);
                    for (int priorityIndex = 0; priorityIndex < priorityOidValues.Length; priorityIndex += 2)
                    {
                        var oidWithSuffix = value[0].ToString();
                        // Everything from the first double quote onward is replaced by the quoted
                        // piece. Text with no quote makes IndexOf return -1, so Substring throws
                        // and the outer catch logs it before moving to the next entry.
                        var oidMain = oidWithSuffix.Substring(oidWithSuffix.IndexOf('"'));
                        var oid = oidWithSuffix.Replace(oidMain, "\"" + priorityOidValues[priorityIndex] + "\"");

                        try
                        {
                            // A repeated key, or a value[1] that is not a string[], throws here.
                            // The first key is kept, and the failure is logged with value[0] cast
                            // to Regex and encoded as Base64.
                            classicOids.Add(oid, (string[])value[1]);
                        }
                        catch (Exception ex)
                        {
                            Log.Log(LogLevel.Warning, $@",{{""Message"":""{oid ?? "null"}"",""Object"":""{(value[0] != null ? Convert.ToBase64String(Encoding.Default.GetBytes(((Regex)value[0]).ToString().Replace("\"", "").Replace(",", ""))) : "null")}"",""Exception"":""{ex?.ToString() ?? "null"}", Array.Empty<object>());
                        }

                    }
                }
                catch (Exception exc)
                {
                    Log.Log(LogLevel.Warning, $@",{{""Message"":""{exc?.ToString() ?? "null"}", Array.Empty<object>());
                }
            }
            return classicOids;
        }

        /// <summary>
        /// Scans every address with at most min(list.Length, Limit) workers at once, each paired
        /// with its own ManualResetEvent. cache is created when null and passed by reference to
        /// each worker.
        /// </summary>
        public void ScanAddresses(IPAddress[] list, ref SerializableDictionary<IPAddress, CacheItem> cache, bool deepScan, AuditField[] fields, QueryResultsHandler handler)
        {
            if (cache == null)
                cache = new SerializableDictionary<IPAddress, CacheItem>();

            int nThread = Math.Min(list.Length, Limit);

            ManualResetEvent[] autoEvent = new ManualResetEvent[nThread];

            AuditWorker[] query = new AuditWorker[nThread];

            try
            {
                for (int i = 0; i < nThread; i++)
                {
                    autoEvent[i] = new ManualResetEvent(false);
                    query[i] = new AuditWorker(list[i], fields, handler, autoEvent[i], this, ref cache, deepScan, JobCount, Log);
                    query[i].Start();
                }
                int offset = nThread;
                while (offset < list.Length)
                {

                    // WaitAny returns the slot whose worker signaled. The event must be reset,
                    // because a manual-reset event stays set and would be returned again at once.
                    int index = WaitHandle.WaitAny(autoEvent);
                    autoEvent[index].Reset();

                    if (query[index] != null)
                    {
                        if (query[index].IsRunning)
                        {
                            ((IDisposable)query[index]).Dispose();
                            query[index].Stop();
                            query[index] = null;

                        }
                    }
                    // The freed slot takes the next address and keeps its event. With 10 addresses
                    // and Limit 4, slots 0–3 start first and addresses 4 through 9 go to whichever
                    // slots finish first.
                    query[index] = new AuditWorker(list[offset++], fields, handler, autoEvent[index], this, ref cache, deepScan, JobCount, Log);
                    query[index].Start();
                }

                // Waits until the latest worker in each slot has signaled before cleanup begins.
                foreach (ManualResetEvent e in autoEvent)
                {
                    e.WaitOne();
                }
            }
            catch (ThreadAbortException e)
            {
                // Thread aborts are logged at Debug level, while other exceptions are logged at
                // Error.
                Log.Log(LogLevel.Debug, string.Format("Exception: {0}, stack trace: {1}", e.Message, e.StackTrace), Array.Empty<object>());
            }
            catch (Exception e)
            {
                Log.Log(LogLevel.Error, string.Format("Exception: {0}, stack trace: {1}", e.Message, e.StackTrace), Array.Empty<object>());
            }
            finally
            {
                // After a normal end or an exception, any worker still running is disposed and
                // stopped, and every event that was created is closed.
                foreach (AuditWorker q in query)
                {
                    if (q != null)
                    {
                        if (q.IsRunning)
                        {
                            ((IDisposable)q).Dispose();
                            q.Stop();
                        }
                    }
                }
                foreach (ManualResetEvent e in autoEvent)
                {
                    if (e != null)
                    {
                        e.Close();
                    }
                }
            }
        }
    }

}

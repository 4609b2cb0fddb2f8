/*
 * Runs an SNMP audit of a device and returns the printer records it collects as an array.
 * CollectPrinterAudits does a first read through the shared onsiteSnmp connection, and the string
 * that read returns picks one of three paths: a single CollectPrinterAudit call,
 * CollectIndexedAudits, or PollPrinterIndexes. The last two walk instance numbers up to a count
 * read from the device. Every path pushes its non-null results into one Queue, which becomes the
 * returned array. ProbeSnmpSupport and ProbeUsbMode query a per-instance value with a temporarily
 * longer timeout and put the original timeout back afterwards.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Net;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.Models;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Helpers;

namespace PrinterAudit
{
    public sealed partial class PrinterAuditCollector : IDisposable
    {
        /// <summary>
        /// Returns null in two cases: cancellation was already requested on entry, or the path
        /// choice ends in the final branch with a string that isn't the first special value on a
        /// connection that isn't IsZenviviaAgent. Every other outcome, including a caught exception
        /// or a null onsiteSnmp, returns an array, which may be empty.
        /// </summary>
        internal PrinterAuditData[] CollectPrinterAudits(
            IPAddress ipAddress,
            AuditField[] auditFieldArray,
            ref CacheItem cacheItem,
            bool protocolStatusOnSnmp,
            Timer timer,
            CancellationToken cancellationToken)
        {
            // tables is passed by ref to ReadPrinterAudit, FindMatchingOids and the collectors,
            // and the walk methods replace it with a fresh dictionary for each instance.
            Dictionary<string, DataTable> tables = new Dictionary<string, DataTable>();
            // printer data
            PrinterAuditData printerData = new PrinterAuditData(new AuditField[EmbeddedData.ReadInt32(2275)]);
            // collectedValue is passed by ref to both ReadPrinterAudit and FindMatchingOids, so
            // the two calls share one map.
            Dictionary<AuditField, bool> collectedValue = new Dictionary<AuditField, bool>();
            // TimeTag and before time the whole call, and the duration is logged at the end only
            // when TimeTag is non-empty.
            string TimeTag = PrinterAuditHelpers.GetCallerName();
            DateTime before = DateTime.Now;
            // Cancellation is tested here only before any SNMP work starts; after this the token
            // is just passed down to the called methods.
            if (cancellationToken.IsCancellationRequested)
            {
                Log.Log((LogLevel)EmbeddedData.ReadInt32(2279), EncodedStrings.DecodeString(6666), Array.Empty<object>());
                return null;
            }

            // Every path adds to this one queue, and the order of insertion is the order of the
            // returned array.
            Queue printerDataQueue = new Queue();

            try
            {
                if (onsiteSnmp != null)
                {
                    // readData starts from an embedded flag and is replaced by a second flag when
                    // the read returns an empty string, so an empty reply can change whether any
                    // path below runs.
                    bool readData = EmbeddedData.ReadInt32(2283) != 0;
                    // ReadPrinterAudit performs the first read, and its returned string drives
                    // every branch choice below.
                    string sysOjb = ReadPrinterAudit(onsiteSnmp, ref tables, ref printerData, ref collectedValue, cancellationToken);
                    Log.Log((LogLevel)EmbeddedData.ReadInt32(2287),
                        EncodedStrings.DecodeString(6787) + onsiteSnmp.IPAddress.ToString() + EncodedStrings.DecodeString(1) + sysOjb, Array.Empty<object>());

                    if (String.IsNullOrEmpty(sysOjb))
                    {
                        readData = EmbeddedData.ReadInt32(2291) != 0;
                    }
                    if (readData)
                    {
                        // The && chain short-circuits, so FindMatchingOids runs only when the
                        // string equals neither special value. A non-null result from it selects a
                        // single audit of this device.
                        if (sysOjb != EncodedStrings.DecodeString(2827) &&
                            sysOjb != EncodedStrings.DecodeString(2870) &&
                            FindMatchingOids(
                                    sysOjb,
                                    onsiteSnmp,
                                    null,
                                    errorLimit,
                                    ref tables,
                                    ref printerData,
                                    ref collectedValue,
                                    EmbeddedData.ReadInt32(2295) != 0,
                                    cancellationToken) != null)
                        {
                            Log.Log((LogLevel)EmbeddedData.ReadInt32(2299),
                                onsiteSnmp.IPAddress.ToString() + EncodedStrings.DecodeString(6826), Array.Empty<object>());
                            // Single-device path: CollectPrinterAudit is called once, with an
                            // instance number taken from embedded data and a null in place of the
                            // string that the walk methods pass as sysObjId.
                            PrinterAuditData printerData2 = CollectPrinterAudit(
                                onsiteSnmp,
                                EmbeddedData.ReadInt32(2303),
                                null,
                                auditFieldArray,
                                errorLimit,
                                ref tables,
                                timer,
                                cancellationToken);
                            if (printerData2 != null)
                            {
                                printerDataQueue.Enqueue(printerData2);
                            }
                        }
                        else if (sysOjb == EncodedStrings.DecodeString(2870))
                        {
                            // Reached when the string equals the second special value: every
                            // instance the device reports is audited through CollectIndexedAudits.
                            Log.Log((LogLevel)EmbeddedData.ReadInt32(2307), EncodedStrings.DecodeString(6891), Array.Empty<object>());
                            CollectIndexedAudits(
                                auditFieldArray,
                                ref tables,
                                printerDataQueue,
                                onsiteSnmp,
                                sysOjb, timer, cancellationToken);
                        }
                        else
                        {
                            // At this point the string is either the first special value or one
                            // that FindMatchingOids did not match. The second case ends with a
                            // null result unless the connection reports IsZenviviaAgent.
                            if (sysOjb != EncodedStrings.DecodeString(2827) && !onsiteSnmp.IsZenviviaAgent)
                            {
                                return null;
                            }
                            Log.Log((LogLevel)EmbeddedData.ReadInt32(2311), EncodedStrings.DecodeString(6968), Array.Empty<object>());
                            // PollPrinterIndexes uses ipAddress only in its log text; its SNMP
                            // traffic goes through onsiteSnmp.
                            PollPrinterIndexes(
                                ipAddress,
                                auditFieldArray,
                                ref tables,
                                printerDataQueue,
                                onsiteSnmp,
                                sysOjb, timer, cancellationToken);
                        }
                    }
                }
                else
                {
                    // With no onsiteSnmp nothing is queued, so an empty array is returned.
                    Log.Log((LogLevel)EmbeddedData.ReadInt32(2315),
                        string.Format(EncodedStrings.DecodeString(7043)), Array.Empty<object>());
                }
            }
            catch (Exception ex)
            {
                // Any exception from the paths above is logged with the address, message and stack
                // trace and then swallowed, so the records queued before the failure are still
                // returned.
                Log.Log((LogLevel)EmbeddedData.ReadInt32(2319),
                    string.Format(EncodedStrings.DecodeString(7132), ipAddress, ex.Message, ex.StackTrace), Array.Empty<object>());
            }
            // The array is sized from the queue's count, so a path that queued nothing yields an
            // empty array rather than null.
            PrinterAuditData[] ret = new PrinterAuditData[printerDataQueue.Count];
            printerDataQueue.CopyTo(ret, EmbeddedData.ReadInt32(2323));

            if (!String.IsNullOrEmpty(TimeTag))
            {
                Log.Log((LogLevel)EmbeddedData.ReadInt32(2327),
                    string.Format(ipAddress?.ToString() + EncodedStrings.DecodeString(7239), TimeTag, (DateTime.Now - before).ToString()), Array.Empty<object>());
            }

            return ret;
        }

        /// <summary>
        /// Walks instance numbers from an embedded start value up to a count read from ee and runs
        /// CollectPrinterAudit for each instance, queueing every non-null record. Results are
        /// queued in the finally block, so a record produced earlier in an iteration is kept even
        /// when a later step in that iteration throws.
        /// </summary>
        void PollPrinterIndexes(
            IPAddress parentIpAddress,
            AuditField[] auditFieldArray,
            ref Dictionary<string, DataTable> osd,
            Queue printerDataQueue,
            IOnsiteSnmp ee,
            string sysObjId,
            Timer loadingTimer,
            CancellationToken cancellationToken)
        {
            // maxFailures becomes the timeout only when it exceeds the embedded threshold;
            // otherwise defaultTimeout applies.
            if (maxFailures > EmbeddedData.ReadInt32(2331))
            {
                ee.Timeout = maxFailures;
            }
            else
            {
                ee.Timeout = defaultTimeout;
            }

            // TryParse overwrites readEnd even when it fails, and on failure the loop never runs,
            // so the device's reply alone sets the upper bound. An exception from Get or from a
            // null Value happens outside the per-instance try and reaches the handler in
            // CollectPrinterAudits.
            int readEnd = EmbeddedData.ReadInt32(2335);

            if (int.TryParse(ee.Get(EncodedStrings.DecodeString(7304)).Value.ToString(), out readEnd))
            {
                for (int p = EmbeddedData.ReadInt32(2339); p <= readEnd; p += EmbeddedData.ReadInt32(2423))
                {
                    PrinterAuditData printerData = null;
                    // Because osd is passed by ref, after the loop the caller's tables holds the
                    // dictionary from the last instance.
                    osd = new Dictionary<string, DataTable>();
                    var cacheItem = new CacheItem();
                    cacheItem.CommunityName = EncodedStrings.DecodeString(7355);
                    cacheItem.UseSnmpv3 = EmbeddedData.ReadInt32(2343) != 0;
                    cacheItem.IsUsbDevice = EmbeddedData.ReadInt32(2347) != 0;
                    IOnsiteSnmp ee2 = null;
                    try
                    {
                        ee2 = onsiteSnmp;
                        if (ee2 != null)
                        {
                            ee2.Timeout = ee.Timeout;
                            DateTime now = DateTime.Now;
                            // proceedForSubDevices starts from an embedded flag. When the
                            // field-array length differs from an embedded value, it is replaced by
                            // ProbeSnmpSupport's answer for this instance, which then decides
                            // whether CollectPrinterAudit runs.
                            bool proceedForSubDevices = EmbeddedData.ReadInt32(2351) != 0;

                            if (auditFieldArray.Length != EmbeddedData.ReadInt32(2355))
                            {
                                Log.Log((LogLevel)EmbeddedData.ReadInt32(2359),
                                    EncodedStrings.DecodeString(7368) + parentIpAddress?.ToString() + EncodedStrings.DecodeString(2154) + p.ToString(), Array.Empty<object>());
                                proceedForSubDevices = ProbeSnmpSupport((ProbeKind)EmbeddedData.ReadInt32(2363), ee2, p);
                            }

                            try
                            {
                                if (proceedForSubDevices)
                                {
                                    printerData = CollectPrinterAudit(
                                                ee2,
                                                p, sysObjId, auditFieldArray, errorLimit, ref osd, loadingTimer, cancellationToken);
                                }
                            }
                            catch (System.Threading.ThreadAbortException)
                            {
                                // An abort during the audit is logged with the parent address, the
                                // instance and JobCount instead of being left to the general
                                // handler.
                                Log.Log((LogLevel)EmbeddedData.ReadInt32(2367), String.Format(EncodedStrings.DecodeString(7417),
                                    parentIpAddress, p, JobCount), Array.Empty<object>());
                            }

                            if (auditFieldArray.Length != EmbeddedData.ReadInt32(2371))
                            {
                                // Under the same kind of length check, the time spent on this
                                // instance since now is logged, and then ProbeUsbMode queries it.
                                Log.Log((LogLevel)EmbeddedData.ReadInt32(2375),
                                    EncodedStrings.DecodeString(7551) + parentIpAddress?.ToString() + EncodedStrings.DecodeString(2154) + p.ToString()
                                    + EncodedStrings.DecodeString(7602) + (DateTime.Now - now).ToString(), Array.Empty<object>());
                                ProbeUsbMode(ee2, p);
                            }
                        }
                        // A continue inside the try still runs the finally block, so queueing and
                        // pacing happen for every instance whether it succeeded or threw.
                        continue;
                    }
                    catch (Exception ex)
                    {
                        Log.Log((LogLevel)EmbeddedData.ReadInt32(2407), String.Format(EncodedStrings.DecodeString(7625),
                            parentIpAddress.ToString(), p, ex.Message), Array.Empty<object>());
                        continue;
                    }
                    finally
                    {
                        // This logging, queueing and optional pause run for every instance.
                        // Thread.Sleep paces consecutive instances only when the field array is
                        // longer than an embedded threshold.
                        Log.Log((LogLevel)EmbeddedData.ReadInt32(2411),
                            string.Format(parentIpAddress?.ToString() + EncodedStrings.DecodeString(7799)), Array.Empty<object>());

                        if (printerData != null)
                        {
                            printerDataQueue.Enqueue(printerData);
                        }

                        if (auditFieldArray.Length > EmbeddedData.ReadInt32(2415))
                        {
                            Thread.Sleep(EmbeddedData.ReadInt32(2419));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Walks instances the same way as PollPrinterIndexes but leaves the timeout on ee
        /// unchanged. It calls ProbeSnmpSupport under a length check but runs CollectPrinterAudit
        /// for every instance regardless of the probe's answer, and it logs each instance that
        /// yields no record.
        /// </summary>
        void CollectIndexedAudits(
            AuditField[] auditFieldArray,
            ref Dictionary<string, DataTable> osd,
            Queue printerDataQueue,
            IOnsiteSnmp ee,
            string sysObjId,
            Timer loadingTimer,
            CancellationToken cancellationToken)
        {
            int readEnd = EmbeddedData.ReadInt32(2427);

            // As in PollPrinterIndexes, a reply that does not parse as an integer leaves the loop
            // unrun and nothing is queued.
            if (int.TryParse(ee.Get(EncodedStrings.DecodeString(7880)).Value.ToString(), out readEnd))
            {
                for (int p = EmbeddedData.ReadInt32(2431); p <= readEnd; p += EmbeddedData.ReadInt32(2491))
                {
                    PrinterAuditData printerData = null;
                    osd = new Dictionary<string, DataTable>();
                    var cacheItem = new CacheItem();
                    cacheItem.CommunityName = EncodedStrings.DecodeString(7355);
                    cacheItem.UseSnmpv3 = EmbeddedData.ReadInt32(2435) != 0;
                    cacheItem.IsUsbDevice = EmbeddedData.ReadInt32(2439) != 0;
                    IOnsiteSnmp ee2 = null;
                    try
                    {
                        ee2 = onsiteSnmp;
                        if (ee2 != null)
                        {
                            // The connection used for each instance gets the timeout ee has when
                            // this method starts.
                            ee2.Timeout = ee.Timeout;
                            if (auditFieldArray.Length != EmbeddedData.ReadInt32(2443))
                            {
                                ProbeSnmpSupport((ProbeKind)EmbeddedData.ReadInt32(2447), ee2, p);
                            }
                            printerData = CollectPrinterAudit(
                                    ee2,
                                    p, sysObjId, auditFieldArray, errorLimit, ref osd, loadingTimer, cancellationToken);
                        }
                        continue;
                    }
                    catch (Exception ex)
                    {
                        // The log entry carries the instance number, the message and the stack
                        // trace. The continue then runs the finally block and moves on to the next
                        // instance.
                        String errMsg = ex.Message;
                        Log.Log((LogLevel)EmbeddedData.ReadInt32(2451),
                            EncodedStrings.DecodeString(7931) + p.ToString() + EncodedStrings.DecodeString(2617) + errMsg
                            + EncodedStrings.DecodeString(4503) + ex.StackTrace, Array.Empty<object>());
                        continue;
                    }
                    finally
                    {
                        Log.Log((LogLevel)EmbeddedData.ReadInt32(2483),
                            string.Format(EncodedStrings.DecodeString(7950)), Array.Empty<object>());

                        // An empty result is logged per instance here, which also covers instances
                        // whose audit threw before printerData was set.
                        if (printerData != null)
                        {
                            printerDataQueue.Enqueue(printerData);
                        }
                        else
                        {
                            Log.Log((LogLevel)EmbeddedData.ReadInt32(2487),
                                EncodedStrings.DecodeString(7931) + p.ToString() + EncodedStrings.DecodeString(8029), Array.Empty<object>());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds an OID from a prefix chosen by kind, the instance number, a further string and
        /// EmptyValueMarker. It returns the first embedded flag unless the reply is non-empty and
        /// differs from EmptyValueMarker, in which case it returns the second. A failed Get, or a
        /// Value that is not a string, leaves the first flag in place.
        /// </summary>
        bool ProbeSnmpSupport(ProbeKind kind, IOnsiteSnmp snmp, int instance)
        {
            bool retval = EmbeddedData.ReadInt32(2495) != 0;
            int originalTimeout = snmp.Timeout;
            // The timeout grows by retryDelay only for this probe. It is restored below even when
            // Get throws, because the empty catch swallows every exception before the reset line
            // runs.
            snmp.Timeout = snmp.Timeout + retryDelay;

            try
            {
                // kind is compared as an int with an embedded value: equal selects one prefix, and
                // any other kind selects the other.
                string probeOid = (int)kind != EmbeddedData.ReadInt32(2499)
                    ? EncodedStrings.DecodeString(3043)
                    : EncodedStrings.DecodeString(2990);
                var snmpData = snmp.Get(probeOid + instance.ToString() + EncodedStrings.DecodeString(9) + EmptyValueMarker);
                string reply = (string)snmpData.Value;

                if (!String.IsNullOrEmpty(reply))
                {
                    if (!reply.Equals(EmptyValueMarker))
                    {
                        retval = EmbeddedData.ReadInt32(2503) != 0;
                    }
                }
            }
            catch
            {
            }

            snmp.Timeout = originalTimeout;

            return retval;
        }

        /// <summary>
        /// Follows the same pattern as ProbeSnmpSupport, using the prefix ProbeSnmpSupport picks
        /// for the matching kind and EnabledValueMarker as the suffix. The result changes only when
        /// the reply equals that marker exactly; a null reply throws on Equals, the exception is
        /// swallowed, and the initial flag is returned.
        /// </summary>
        bool ProbeUsbMode(IOnsiteSnmp snmp, int instance)
        {
            bool retval = EmbeddedData.ReadInt32(2507) != 0;
            int originalTimeout = snmp.Timeout;
            snmp.Timeout = snmp.Timeout + retryDelay;

            try
            {
                string reply = (string)snmp.Get(EncodedStrings.DecodeString(2990) + instance.ToString() + EncodedStrings.DecodeString(9) + EnabledValueMarker).Value;

                if (reply.Equals(EnabledValueMarker))
                {
                    retval = EmbeddedData.ReadInt32(2511) != 0;
                }
            }
            catch
            {
            }

            // The original timeout is restored here on every path, because the empty catch above
            // swallows every exception.
            snmp.Timeout = originalTimeout;

            return retval;
        }
    }
}

/*
 * Builds one printer instance's audit over SNMP. It arms the scan timer, splits the requested
 * fields and resolves a map location. Each field not yet resolved is then filled from its map
 * entry, or, for description and location without an entry, from a direct OID read. When the split
 * kept every requested field, each collector in Collectors may read the device and can void the
 * whole audit. A field-status map, passed by reference to FindMatchingOids and TryQueryAuditField,
 * marks filled fields so later steps skip them.
 */
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Threading;

namespace PrinterAudit
{
    public sealed partial class PrinterAuditCollector : IDisposable
    {
        /// <summary>
        /// Returns null when cancelled, when the map location is empty, when FindMatchingOids gives
        /// null, when a collector refuses the device, or when any exception reaches the outer
        /// catch. datasetMap is passed by reference through to the lookups so they can update it.
        /// </summary>
        private PrinterAuditData CollectPrinterAudit(IOnsiteSnmp snmp, int instance, string tenantName, AuditField[] fields, int snmpTimeOut, ref Dictionary<string, DataTable> datasetMap, Timer scanTimer, CancellationToken cancellationToken)
        {
            PrinterAuditData audit = null;
            try
            {
                // Both branches give JobCount * (instance + 1) as a one-shot due time, because
                // Timeout.Infinite disables repeats. For example, with JobCount 30000, instance 0
                // waits 30000 ms and instance 2 waits 90000 ms.
                if (scanTimer != null)
                {
                    Log.Log(LogLevel.Info, $"Running auditing for Printer:{snmp.IPAddress}(Instance#{instance}). Setting scan timer...", Array.Empty<object>());
                    if (instance == 0)
                    {
                        scanTimer.Change(JobCount, Timeout.Infinite);
                    }
                    else
                    {
                        scanTimer.Change(JobCount * (instance + 1), Timeout.Infinite);
                    }
                }

                // The token is checked here, before each field and before each collector; each
                // check returns null rather than a partial audit.
                if(cancellationToken.IsCancellationRequested)
                {
                    Log.Log(LogLevel.Info, "Engine Communication was cancelled by IXMEBEX. Audit request stopped. See older log to review auditing progress and status", Array.Empty<object>());
                    return null;
                }

                // TryQueryAuditField receives this table and may add entries to it. Every value is
                // cast to IDisposable and disposed after the field loop, so a value of any other
                // type throws into the outer catch.
                var snmpResult = new Hashtable();

                var auditFields = new List<AuditField>();

                audit = SplitAuditFields(fields, auditFields);
                // Every field starts false, meaning unresolved.
                Dictionary<AuditField, bool> stateMap = BuildFieldStatusMap(auditFields);


                // The IP is set before any other step so that logs and the failure message in the
                // else branch can read it.
                audit[AuditField.IP] = snmp.IPAddress;

                // Only non-zero instances read the serial number, using the key "SerialNumber."
                // followed by the instance number.
                if (instance != 0)
                {
                    audit[AuditField.SerialNumber] = snmp.Get("SerialNumber." + instance).Value as string;
                }
                Log.Log(LogLevel.Debug, $"Entering ValidateAuditFieldsToObject instance {(audit[AuditField.IP]).ToString()}.", Array.Empty<object>());
                // More than four requested fields selects the map path. Four or fewer only logs a
                // communication failure and returns the audit holding what is set so far, such as
                // the IP.
                if (fields.Length > 4)
                {
                    // The same charset string chooses the SNMP encoding and is also the prefix of
                    // the OID strings read in the fallbacks.
                    var encodingCharset = FormatAuditValue(instance, tenantName);
                    snmp.LocalEncoding = GetEncoding(snmp, encodingCharset);
                    Log.Log(LogLevel.Debug, "Setting Local Encoding " + encodingCharset, Array.Empty<object>());
                    var mapLocation = ReadStringWithFallback(snmp, encodingCharset);
                    Log.Log(LogLevel.Debug, $"Map location = {mapLocation}", Array.Empty<object>());

                    if (string.IsNullOrEmpty(mapLocation))
                    {
                        return null;
                    }

                    // FindMatchingOids may fill audit values and set stateMap entries by
                    // reference, so the loop below skips fields it already resolved.
                    string[] mapFields = FindMatchingOids(mapLocation, snmp, encodingCharset, snmpTimeOut, ref datasetMap, ref audit, ref stateMap, instance > 0, cancellationToken);
                    if (mapFields == null)
                    {
                        Log.Log(LogLevel.Error, "Map path Fatal Error. Aborting audit...", Array.Empty<object>());
                        return null;
                    }

                    if(audit.Exists(AuditField.LegacyMapFields))
                    {
                        // LegacyMapFields holds Base64 text and is decoded with Encoding.Default
                        // only for this log line.
                        Log.Log(LogLevel.Debug, string.Format("[" + snmp.IPAddress?.ToString() + "] data mapping {0} resulted in [{1}] locations populated in printer.", mapLocation, Encoding.Default.GetString(Convert.FromBase64String(audit[AuditField.LegacyMapFields].ToString()))), Array.Empty<object>());
                    }

                    var callerName = PrinterAuditHelpers.GetCallerName();
                    var currentTime = DateTime.Now;
                    foreach (var field in auditFields)
                    {
                        if(cancellationToken.IsCancellationRequested)
                        {
                            Log.Log(LogLevel.Info, "Engine Communication was cancelled by IXMEBEX. Audit request stopped. See older log to review auditing progress and status", Array.Empty<object>());
                            return null;
                        }

                        // Fields already marked true, for example by FindMatchingOids, are not
                        // queried again.
                        if (!stateMap[field])
                        {
                            try
                            {
                                // mapFields is indexed by the field's position. An index outside
                                // the array throws, which the catch below handles for that field
                                // only.
                                var mapOffsetIndex = PrinterAuditHelpers.IndexOfAuditField(field);
                                var mapItem = mapFields[mapOffsetIndex];
                                if (mapItem != null)
                                {
                                    try
                                    {
                                        // The flag is set before querying so that
                                        // TryQueryAuditField, which receives stateMap, sees this
                                        // field as handled. It stays true even if the query
                                        // throws.
                                        stateMap[field] = true;
                                        audit[field] = TryQueryAuditField(snmp, snmpTimeOut, ref datasetMap, ref stateMap, snmpResult, ref audit, encodingCharset, mapFields, field, mapItem, cancellationToken);
                                    }
                                    catch (Exception exp)
                                    {
                                        Log.Log(LogLevel.Error, $"Error in resolving value for Printer:{snmp.IPAddress}.\nAuditField[{field}].\nInstance#{instance}\nMessage:{exp.StackTrace}", Array.Empty<object>());
                                    }
                                }
                                else
                                {
                                    // Without a map entry, only DeviceDescription and Location
                                    // have fallbacks; any other field stays unset. Each has its
                                    // own try so a failure in one does not block the other.
                                    try
                                    {
                                        if (field.Equals(AuditField.DeviceDescription))
                                        {
                                            var tmp = snmp.GetEx(encodingCharset + BaseOidPattern);
                                            // Stored as Base64 of the Encoding.Default bytes, the
                                            // same form as the Location value below.
                                            audit[AuditField.DeviceDescription] = Convert.ToBase64String(Encoding.Default.GetBytes(tmp.Value.ToString()));
                                        }
                                    }
                                    catch (Exception exp)
                                    {
                                        Log.Log(LogLevel.Error, $"Error in resolving value for AuditField::DeviceDescription \nPrinter:{snmp.IPAddress}.\nInstance#{instance}\nMessage:{exp.StackTrace}", Array.Empty<object>());
                                    }
                                    try
                                    {
                                        if (field.Equals(AuditField.Location))
                                        {
                                            var tmp = snmp.GetEx(encodingCharset + DeviceOidPattern);
                                            audit[AuditField.Location] = Convert.ToBase64String(Encoding.Default.GetBytes(tmp.Value.ToString()));
                                        }
                                    }
                                    catch (Exception exp)
                                    {
                                        Log.Log(LogLevel.Error, $"Error in resolving value for AuditField::Location \nPrinter:{snmp.IPAddress}.\nInstance#{instance}\nMessage:{exp.StackTrace}", Array.Empty<object>());
                                    }
                                }

                            }
                            catch (Exception exp)
                            {
                                Log.Log(LogLevel.Error, "Error while loading values for AuditField " + field.ToString() + " " + exp.Message, Array.Empty<object>());
                            }
                        }
                    }
                    if(!string.IsNullOrEmpty(callerName))
                    {
                        // The elapsed time covers the whole field loop, measured from currentTime
                        // set before it.
                        Log.Log(LogLevel.Debug, string.Format(snmp.IPAddress?.ToString() + ".Time taken for {0} audit Directory: -> {1}", callerName, (DateTime.Now - currentTime).ToString()), Array.Empty<object>());
                    }
                    // The handles are disposed only after all field queries have finished, since
                    // those queries add to and use this table.
                    foreach (var inst in snmpResult.Values)
                    {
                        ((IDisposable)inst).Dispose();
                    }

                    // Collectors run only when the field split kept every requested field.
                    // Otherwise the audit is returned with just the map-resolved values.
                    if (fields.Length == auditFields.Count)
                    {
                        Log.Log(LogLevel.Debug, $"MAP MODE: AUDIT STARTED for {snmp.IPAddress}.\nInstance#{instance}", Array.Empty<object>());
                        foreach (var outfield in Collectors)
                        {
                            if(cancellationToken.IsCancellationRequested)
                            {
                                Log.Log(LogLevel.Info, "Engine Communication was cancelled by IXMEBEX. Audit request stopped. See older log to review auditing progress and status", Array.Empty<object>());
                                return null;
                            }

                            currentTime = DateTime.Now;
                            Log.Log(LogLevel.Debug, "Running Plugin For: -> " + outfield.GetType().ToString(), Array.Empty<object>());
                            try
                            {
                                // A false result sets the audit to null and stops the remaining
                                // collectors. An exception is logged at Info level and the next
                                // collector still runs.
                                if (!outfield.TryReadDevice(snmp, encodingCharset, audit, snmpTimeOut, mapLocation, mapFields, EncodedCache, cancellationToken))
                                {
                                    audit = null;
                                    break;
                                }
                            }
                            catch (Exception exp)
                            {
                                Log.Log(LogLevel.Info, $"Error in Inspecting Audit readings through Output Module:{outfield.GetType().ToString()}\nPrinter:{snmp.IPAddress}.\nInstance#{instance}\nMessage:{exp.StackTrace}", Array.Empty<object>());
                            }

                            if(!string.IsNullOrEmpty(callerName))
                            {
                                Log.Log(LogLevel.Debug, string.Format(snmp.IPAddress?.ToString() + " " + outfield.GetType().Name + ".Time taken for output module {0}: -> {1}", callerName, (DateTime.Now - currentTime).ToString()), Array.Empty<object>());
                            }
                        }
                    }
                    // The audit can be null here after a collector refused the device.
                    if(audit != null)
                    {
                        Log.Log(LogLevel.Info, $"MAP MODE| COMM RESULT | {audit[AuditField.CommunicationStatus]}", Array.Empty<object>());
                    }
                }
                else
                {
                    Log.Log(LogLevel.Info, $"Audit Failure Type: [COMM] \n Printer:{audit[AuditField.IP]}.\n Unable to talk with print on a bi-directional communication channel.\n Please [a] Enable SNMP on priner from web-server and [b] Make sure IXMEBEX-C is added to trusted SNMP host list. \n Aborting audit...", Array.Empty<object>());
                }


            }
            catch (Exception err)
            {
                Log.Log(LogLevel.Error, $"Audit failed for {snmp.IPAddress}.Instance#{instance}.Exception: {err.StackTrace}", Array.Empty<object>());
                // Any exception, including from SplitAuditFields or the timer, discards the
                // partial audit.
                audit = null;
            }
            return audit;
        }

        private static Dictionary<AuditField, bool> BuildFieldStatusMap(List<AuditField> fields)
        {
            var file = new Dictionary<AuditField, bool>();
            foreach (var field in fields)
            {
                file[field] = false;
            }
            return file;
        }

    }
}

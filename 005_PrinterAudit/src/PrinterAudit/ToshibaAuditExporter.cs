/*
 * Reads a printer's counters, error log, department totals and option flags over SNMP and combines
 * them with values already held in a PrinterAuditData record. The result is stored back on that
 * record as Base64 text of gzip-compressed JSON. ExportCounterData is the entry point:
 * CreateNotification builds one CounterNotification through the proxy, and CreateJsonPayload wraps
 * it in a DDCCommonData envelope and compresses it. The static parallel tables map each counter
 * slot to a mode, colour and type, and each option OID to an option name. The proxy is disposed
 * inside CreateNotification, so every SNMP read must happen before that point.
 */
using IXMEBEX.Fallback.Onsite.Common;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using Zenvivia.Printing.PrinterProcessors.Tasks.Toshiba;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace PrinterAudit
{
    /// <summary>
    /// All members are static, so the masking flags and the logger are shared by every export in
    /// the process.
    /// </summary>
    public class ToshibaAuditExporter
    {
        private static bool _disableMachineAddress;
        /// <summary>
        /// When true, the machine name is replaced with an empty string.
        /// </summary>
        private static bool _disableMachineHostname;
        /// <summary>
        /// When true, the MAC address is replaced with an empty string.
        /// </summary>
        private static bool _disableMachineMAC;
        /// <summary>
        /// When true, CreateNotification skips GetErrorHistory entirely.
        /// </summary>
        private static bool _disableErrorHistory;
        /// <summary>
        /// When true, CreateNotification skips GetDepartmentCodes entirely.
        /// </summary>
        private static bool _disableDepartmentCodes;
        /// <summary>
        /// While this is null, every EventLogger?.Log call does nothing, so the errors caught in
        /// this class are dropped without a trace.
        /// </summary>
        private static ILogger EventLogger = null;

        // Note: The order of the items in the 3 arrays below MUST be the same
        private static readonly CounterMode[] _counterMode = new CounterMode[]
        {
            CounterMode.COPIER,
            CounterMode.COPIER,
            CounterMode.COPIER,
            CounterMode.COPIER,
            CounterMode.COPIER,
            CounterMode.COPIER,
            CounterMode.COPIER,
            CounterMode.COPIER,

            CounterMode.BW_PRINTER,
            CounterMode.BW_PRINTER,

            CounterMode.C_PRINTER,
            CounterMode.C_PRINTER,
            CounterMode.C_PRINTER,
            CounterMode.C_PRINTER,
            CounterMode.C_PRINTER,
            CounterMode.C_PRINTER,

            CounterMode.FAX,
            CounterMode.FAX,
            CounterMode.FAX,
            CounterMode.FAX,

            CounterMode.SCANNER,
            CounterMode.SCANNER,
            CounterMode.SCANNER,
            CounterMode.SCANNER,
            CounterMode.SCANNER,
            CounterMode.SCANNER,
            CounterMode.SCANNER,
            CounterMode.SCANNER
        };
        /// <summary>
        /// Colour of each counter slot, read at the same index as _counterMode in GetChargeCounter.
        /// For example, slot 2 is a copier single-colour counter.
        /// </summary>
        private static readonly CounterColor[] _counterColor = new CounterColor[]
        {
            CounterColor.BW,
            CounterColor.BW,
            CounterColor.SINGLE_COLOR,
            CounterColor.SINGLE_COLOR,
            CounterColor.C_2COLOR,
            CounterColor.C_2COLOR,
            CounterColor.C_F_COLOR,
            CounterColor.C_F_COLOR,

            CounterColor.BW,
            CounterColor.OTHER,

            CounterColor.BW,
            CounterColor.BW,
            CounterColor.SINGLE_COLOR,
            CounterColor.SINGLE_COLOR,
            CounterColor.C_F_COLOR,
            CounterColor.C_F_COLOR,

            CounterColor.BW,
            CounterColor.BW,
            CounterColor.C_F_COLOR,
            CounterColor.C_F_COLOR,

            CounterColor.BW,
            CounterColor.BW,
            CounterColor.SINGLE_COLOR,
            CounterColor.SINGLE_COLOR,
            CounterColor.C_2COLOR,
            CounterColor.C_2COLOR,
            CounterColor.C_F_COLOR,
            CounterColor.C_F_COLOR
        };
        /// <summary>
        /// Simplex or duplex type of each slot, read at the same index as the other two tables.
        /// </summary>
        private static readonly CounterType[] _counterType = new CounterType[]
        {
            CounterType.COUNTER_SIMPLEX,
            CounterType.COUNTER_SIMPLEX,

            CounterType.COUNTER_SIMPLEX,
            CounterType.COUNTER_SIMPLEX,

            CounterType.COUNTER_SIMPLEX,
            CounterType.COUNTER_SIMPLEX,

            CounterType.COUNTER_SIMPLEX,
            CounterType.COUNTER_SIMPLEX,

            CounterType.COUNTER_SIMPLEX,
            CounterType.COUNTER_SIMPLEX,

            CounterType.COUNTER_DUPLEX,
            CounterType.COUNTER_DUPLEX,

            CounterType.COUNTER_DUPLEX,
            CounterType.COUNTER_DUPLEX,

            CounterType.COUNTER_DUPLEX,
            CounterType.COUNTER_DUPLEX,

            CounterType.COUNTER_DUPLEX,
            CounterType.COUNTER_DUPLEX,

            CounterType.COUNTER_DUPLEX,
            CounterType.COUNTER_DUPLEX
        };
        // Options flags we still want to be able to see
        private static readonly OptionsFlagName[] _optionsFlagName = new OptionsFlagName[]
        {
            OptionsFlagName.A4_LEF,
            OptionsFlagName.ADF,
            OptionsFlagName.AUTOCLICK,
            OptionsFlagName.BPMODE,
            OptionsFlagName.DADF,
            OptionsFlagName.FAX,
            OptionsFlagName.FINISHER,
            OptionsFlagName.FINISHERBIND,
            OptionsFlagName.FINISHERSTP,
            OptionsFlagName.FINISHERSTPD,
            OptionsFlagName.GBC,
            OptionsFlagName.LIB,
            OptionsFlagName.NPSLIB,
            OptionsFlagName.NPTLIB
        };
        /// <summary>
        /// OID suffix for each option, matched by position to _optionsFlagName. For example, index
        /// 1 pairs ADF with the suffix ending .1.12. A null entry means the option at that position
        /// is never queried.
        /// </summary>
        private static readonly string[] _optionsFlagOID = new String[]
        {
            null,
            ".1.3.6.1.4.1.△.1.12",
            ".1.3.6.1.4.1.△.1.64",
            null,
            null,
            ".1.3.6.1.4.1.△.1.35",
            ".1.3.6.1.4.1.△.1.8",
            null,
            null,
            ".1.3.6.1.4.1.△.1.38",
            null,
            ".1.3.6.1.4.1.△.1.14",
            null,
            null,
            null,
            null,
            ".1.3.6.1.4.1.△.1.7"
        };

        /// <summary>
        /// Builds one notification for the printer and, when a payload is produced, writes it to
        /// the record's JSON_RESULT field. The proxy is disposed during this call, so the caller
        /// must not use it afterwards. Any exception is logged if a logger is set, and JSON_RESULT
        /// is then left unchanged.
        /// </summary>
        static public void ExportCounterData(IOnsiteSnmp proxy, PrinterAuditData printer)
        {
            try
            {
                // save notification
                List<CounterNotification> notifications = new List<CounterNotification>()
				{
					CreateNotification(proxy, printer)
				};
                // The next report time is simply the current time, which goes unchanged into the
                // envelope's NextReport.
                DateTime nextReport = DateTime.Now;
                byte[] data = CreateJsonPayload(notifications, nextReport);
                if (data != null)
                {
                    // Base64 turns the gzip bytes into text that can be stored in the audit
                    // record.
                    printer[AuditField.JSON_RESULT] = Convert.ToBase64String(data);
                }
            }
            catch(Exception ex)
            {
                EventLogger?.Log(LogLevel.Error, ex.ToString());
            }
        }

        /// <summary>
        /// Puts the notifications into a DDCCommonData envelope, serializes it to JSON, and
        /// gzip-compresses the UTF-8 bytes of that JSON.
        /// </summary>
        static private byte[] CreateJsonPayload(List<CounterNotification> notifications, DateTime nextReport)
        {
            DDCCommonData ddc = CreateDDCData(DateTime.Now, nextReport);

            ddc.CounterNotification = notifications.ToArray();

            // Null properties are left out, dates use the ISO format, and the output has no
            // indentation, which keeps the payload small.
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
                DateFormatHandling = DateFormatHandling.IsoDateFormat,
                Formatting = Formatting.None
            };

            string jsonString = JsonConvert.SerializeObject(ddc, jsonSettings);
            byte[] data;
            // Compress the data
            using (var compressToStream = new MemoryStream())
            {
                using (var gzipStream = new GZipStream(compressToStream, CompressionMode.Compress))
                {
                    byte[] bytes = Encoding.UTF8.GetBytes(jsonString);
                    gzipStream.Write(bytes, 0, bytes.Length);
                    gzipStream.Flush();
                }
                // This read happens after the gzip stream has been disposed, because disposal
                // writes the final block and trailer; reading earlier would give incomplete data.
                // ToArray still works on the MemoryStream after the gzip stream has closed it.
                data = compressToStream.ToArray();
            }
            return data;
        }

        /// <summary>
        /// Builds the envelope header: the audit date, site id "0", the next report time, and a
        /// software expiry of DateTime.MaxValue. The Specified flags are set so that these dates
        /// count as present.
        /// </summary>
        static private DDCCommonData CreateDDCData(DateTime auditDate, DateTime nextReport)
        {
            DDCCommonData ddc = new DDCCommonData();
            ddc.source = "CanonManage (10)";
            ddc.AuditDate = auditDate;
            ddc.AuditDateSpecified = true;
            // Set the site ID to your Site Number from the Site Setup
            string siteNumer = "0";
            ddc.SiteID = siteNumer;

            ddc.NextReport = nextReport; // signals the next available upload time from device
            ddc.SoftwareExpiresOn = DateTime.MaxValue;
            ddc.SoftwareExpiresOnSpecified = true;
            return ddc;
        }

        /// <summary>
        /// Reads up to ten error-log entries, using indexes 1 to 10. Each entry needs a date string
        /// and then a code. An entry is skipped when either read is null. Returns null when no
        /// entry was found.
        /// </summary>
        static private ErrorData[] GetErrorHistory(IOnsiteSnmp proxy, string rootOID)
        {
            List<ErrorData> errorHistory = new List<ErrorData>();
            try
            {
                // In theory, the error history has a maximum of 10 records
                for (int index = 1; index <= 10; index += 1)
                {
                    ErrorData error = new ErrorData();
                    error.Index = index;
                    string data = (string)proxy.Get(rootOID + String.Format(".1.4.1.△.1.1.7.1.3.{0}", index)).Value;
                    if (data != null)
                    {
                        // The date is read as six two-digit fields, yyMMddHHmmss, with years
                        // counted from 1960. For example, "450312143005" gives 2005-03-12
                        // 14:30:05. A string shorter than 12 characters, or one with non-digits,
                        // throws; the catch then ends the loop and keeps the entries read so far.
                        int year = 1960 + int.Parse(data.Substring(0, 2));
                        int month = int.Parse(data.Substring(2, 2));
                        int day = int.Parse(data.Substring(4, 2));
                        int hours = int.Parse(data.Substring(6, 2));
                        int minutes = int.Parse(data.Substring(8, 2));
                        int seconds = int.Parse(data.Substring(10, 2));
                        error.Date = new DateTime(year, month, day, hours, minutes, seconds);
                        object value = proxy.Get(rootOID + String.Format(".1.4.1.△.1.1.7.1.4.{0}", index)).Value;
                        if (value != null)
                        {
                            int test;
                            Int32 errorCode = 0x0000;
                            // A code that is not an integer leaves errorCode at 0, which is shown
                            // as "0-0".
                            if (int.TryParse(value.ToString(), out test)) // try to get the value as a int
                            {
                                errorCode = test;
                            }
                            // The code is shown as its high byte and low byte in decimal. For
                            // example, 2580 (0x0A14) becomes "10-20".
                            byte msb = (byte)(errorCode >> 8);
                            byte lsb = (byte)(errorCode);
                            error.Code = string.Format("{0}-{1}", msb, lsb);
                            errorHistory.Add(error);
                        }
                    }
                }
            }
            catch
            {
                // We failed. It doesn't matter, just return what we have
            }
            if (errorHistory.Count == 0)
                return null;
            return errorHistory.ToArray();
        }

        /// <summary>
        /// Reads a Large value and a Small value for each slot of the counter tables. counterBase
        /// is a format string. For the Large read, {0} is the slot's countersSmall entry; for the
        /// Small read, it is that entry plus one. {1} is the slot's countersLarge entry, or empty
        /// when countersLarge is null. For example, with the entries 0x1022 and 1, slot 0 reads
        /// 4130 then 4131, with 1 in both reads.
        /// </summary>
        static private ChargeCounter GetChargeCounter(IOnsiteSnmp proxy, string rootOID, string counterBase, int[] countersSmall, int[] countersLarge)
        {
            List<Counter> counters = new List<Counter>();
            try
            {
                for (int index = 0; index < _counterMode.Length; index += 1)
                {
                    Counter counter = new Counter();
                    counter.Mode = _counterMode[index];
                    counter.Color = _counterColor[index];
                    counter.Type = _counterType[index];

                    // A null argument is formatted as an empty string, so the {1} placeholder
                    // disappears when countersLarge is not supplied.
                    object typeIndex = null;
                    if (countersLarge != null)
                        typeIndex = countersLarge[index];

                    AuditExport.ScanValue data = proxy.Get(rootOID + String.Format(counterBase, countersSmall[index], typeIndex));
                    if (data != null)
                    {
                        if (data.Value != null)
                        {
                            int result;
                            // A non-numeric value leaves the field unspecified rather than setting
                            // it to zero.
                            if (int.TryParse(data.Value.ToString(), out result))
                            {
                                counter.Large = result;
                                counter.LargeSpecified = true;
                            }
                        }
                    }
                    data = proxy.Get(rootOID + String.Format(counterBase, countersSmall[index] + 1, typeIndex));
                    if (data != null)
                    {
                        if (data.Value != null)
                        {
                            int result;
                            if (int.TryParse(data.Value.ToString(), out result))
                            {
                                counter.Small = result;
                                counter.SmallSpecified = true;
                            }
                        }
                    }
                    // Slots with neither value are dropped, so the result can hold fewer counters
                    // than the tables have slots.
                    if (!counter.LargeSpecified && !counter.SmallSpecified)
                        continue; // Neither large or small is valid: so don't add it to the list
                    counters.Add(counter);
                }
            }
            catch
            {
                // Stop here and return the counters collected so far
            }
            // An exception stops the loop, and the counters read before it are kept. With none,
            // null is returned so the caller can tell that nothing was read.
            if (counters.Count == 0)
                return null;
            // Finally return the counters
            ChargeCounter cc = new ChargeCounter();
            cc.Counter = counters.ToArray();
            return cc;
        }

        /// <summary>
        /// Builds one DeptNumber for each department index, from 1 up to but not including a bound
        /// read from EmbeddedData. The loop condition is evaluated again on every iteration, so
        /// that bound is read each time. Each entry holds a number, a name, a code and charge
        /// counters. Returns null when no department was added.
        /// </summary>
        static private DepartmentCodes GetDepartmentCodes(IOnsiteSnmp proxy, string rootOID)
        {
            List<DeptNumber> departments = new List<DeptNumber>();
            try
            {
                for (int index = 1; index < EmbeddedData.ReadInt32(10353); index += 1)
                {
                    DeptNumber deptNumber = new DeptNumber();
                    deptNumber.Number = Convert.ToString(proxy.Get(rootOID + String.Format(".4.1.△.1.5.1.4.1.2.{0}", index)).Value);
                    string data = (string)proxy.Get(rootOID + String.Format(".4.1.△.1.5.1.4.1.3.{0}", index)).Value;
                    // The name is turned into bytes with the system default encoding and then
                    // decoded as UTF-16. A first byte of zero leaves DeptName unset. A null or
                    // empty string throws here or at the index check, and the catch then ends the
                    // loop with the departments already added.
                    byte[] dataBytes = Encoding.Default.GetBytes(data);
                    // Only set the name if the data doesn't start with a null character
                    if (dataBytes[0x00] != 0x00)
                    {
                        deptNumber.DeptName = Encoding.Unicode.GetString(dataBytes);
                    }
                    string deptCode = (string)proxy.Get(rootOID + String.Format(".4.1.△.1.5.1.4.1.4.{0}", index)).Value;
                    // The same zero-first-byte test is applied to the code, which is then stored
                    // exactly as read.
                    if (Encoding.Default.GetBytes(deptCode)[0x00] != 0x00)
                    {
                        deptNumber.DeptCode = deptCode;
                    }
                    // The counter base is built by formatting the department index into a decoded
                    // string and then swapping one decoded fragment for another. The eight copier
                    // offsets and the alternating values 1 and 2 follow the same pattern as the
                    // machine-wide call in CreateNotification.
                    deptNumber.ChargeCounter = GetChargeCounter(proxy, rootOID,
                        String.Format(EncodedStrings.DecodeString(32128), index).Replace(EncodedStrings.DecodeString(4570), EncodedStrings.DecodeString(10312)),
                        new int[] { 0x135f, 0x1363, 0x1367, 0x136b, 0x136f, 0x1373, 0x1377, 0x137b }/*COPY*/,
                        new int[] { 0x1, 0x2, 0x1, 0x2, 0x1, 0x2, 0x1, 0x2 });
                    departments.Add(deptNumber);
                }
            }
            catch
            {
                // Or fail silently
            }
            // Don't bother returning if no item is found
            if (departments.Count == 0)
                return null;
            DepartmentCodes deptCodes = new DepartmentCodes();
            deptCodes.DeptNumber =departments.ToArray();
            return deptCodes;
        }

        /// <summary>
        /// Builds the notification from audit fields and SNMP reads. Returns null when the model or
        /// description is missing, or when an exception escapes the inner block, such as a cast of
        /// a field that holds an unexpected type.
        /// </summary>
        static private CounterNotification CreateNotification(IOnsiteSnmp proxy, PrinterAuditData auditData)
        {
            try
            {
                CounterNotification notification = new CounterNotification();
                // If the printer doesn't have these 2 OIDs supported by default,
                // then exit out and avoid uploading
                if ((auditData[AuditField.DEVICE_MODEL] == null) ||
                    (auditData[AuditField.DESCRIPTION] == null))
                {
                    return null;
                }

                // For example, model "X" with description "Y" gives "X Y".
                notification.MachineModel = string.Format("{0} {1}", auditData[AuditField.DEVICE_MODEL], auditData[AuditField.DESCRIPTION]);
                // Get the Serial Number
                if (auditData[AuditField.SERIAL_NUMBER] != null)
                {
                    notification.SerialNumber = (string)auditData[AuditField.SERIAL_NUMBER];
                }
                // Older models
                // If SN is empty, then device will not get uploaded
                if (auditData[AuditField.SYSTEM_NAME] != null)
                {
                    // NUL characters are removed from the system name. When the serial number is
                    // null or whitespace, it becomes "CAN_" followed by the cleaned name;
                    // otherwise the name is not used here.
                    string name = ((string)auditData[AuditField.SYSTEM_NAME]).Replace("\0", null); ;
                    if ((notification.SerialNumber == null) || (notification.SerialNumber.Trim().Length==0))
                    {
                        // convert SystemName to Serial Number
                        notification.SerialNumber = "CAN_" + name;
                    }
                }

                // Get Firmware Version
                if (auditData[AuditField.SOFTWARE_VERSION] != null)
                {
                    notification.FirmwareVersion = (string)auditData[AuditField.SOFTWARE_VERSION];
                }

                // Get Service Tech Details
                ServiceTechnician technician = new ServiceTechnician();
                if (auditData[AuditField.SERVICE_CONTACT] != null)
                {
                    technician.TechNumber = auditData[AuditField.SERVICE_CONTACT] as string;
                }
                if (auditData[AuditField.OWNER_CONTACT] != null)
                {
                    technician.Name = auditData[AuditField.OWNER_CONTACT] as string;
                }
                if ((technician.TechNumber != null) || (technician.Name != null))
                {
                    notification.ServiceTechnician = technician;
                }

                // Get Total Counter
                object total = null;
                if (auditData[AuditField.PRINTER_TOTAL_PAGE_COUNT] != null)
                {
                    total = auditData[AuditField.PRINTER_TOTAL_PAGE_COUNT];
                    // A boxed int zero equals a new Int32, so a zero total is treated as absent
                    // and TotalCounter stays unspecified. Any other value must be a boxed int, or
                    // the cast below throws and the whole notification is dropped.
                    if ((new Int32()).Equals(total))
                        total = null;
                    if (total != null)
                    {
                        notification.TotalCounter = (int)total;
                        notification.TotalCounterSpecified = true;
                    }
                }

                // get oid submodule root
                try
                {
                    if (proxy != null)
                    {
                        // With an empty root, every OID below is used exactly as written.
                        string rootOID = "";
                        // Reads the eight copier slots using the listed offsets, with the second
                        // values alternating between 1 and 2.
                        notification.ChargeCounter = GetChargeCounter(proxy, rootOID, @".1.4.1.△.1.5.1.1.5.5.1.5.1.9.{0}.2.1.4.1.2.1.3.{1}",
                            new int[] { 0x1022, 0x1026, 0x102a, 0x102e, 0x1032, 0x1036, 0x103a, 0x103e }/*COPY*/,
                            new int[] { 0x1, 0x2, 0x1, 0x2, 0x1, 0x2, 0x1, 0x2});
                        // Runs after the SNMP counter read so it can either extend that result or
                        // build a replacement. It also needs the proxy, which is still open at
                        // this point.
                        CreateChargeCounter(auditData, notification, total, proxy, rootOID);
                        if (!_disableErrorHistory)
                        {
                            // Only a non-empty array is stored, so ErrorHistory stays null when
                            // nothing was read.
                            ErrorData[] errors = GetErrorHistory(proxy, rootOID);
                            if ((errors != null) && (errors.Length != 0))
                                notification.ErrorHistory = errors;
                        }

                        // Department codes
                        if (!_disableDepartmentCodes)
                        {
                            DepartmentCodes depts = GetDepartmentCodes(proxy, rootOID);
                            if (depts != null)
                                notification.DepartmentCodes =depts.DeptNumber;
                        }

                        // Machine details are read last, while the proxy is still open.
                        notification.MachineDetails = CreateMachineDetails(auditData, proxy, rootOID);
                    }
                }
                catch(Exception ex)
                {
                    EventLogger?.Log(LogLevel.Error, @"Couldn't retrieve OIDs for notification" + ex.ToString());
                }
                finally
                {
                    // The proxy is disposed here on every path, so all SNMP reads must stay inside
                    // the try above. A failure while disposing is only logged.
                    try
                    {
                        if (proxy != null)
                            proxy.Dispose();
                    }
                    catch(Exception exFinal)
                    {
                        EventLogger?.Log(LogLevel.Error, @"Final exception" + exFinal.ToString());
                    }
                }
                // Get the vendor ID as specified in the MIB2 module root
                if (auditData[AuditField.VENDOR_OID] != null)
                {
                    // For example, a vendor OID value of 1234 gives "enterprises.1234".
                    notification.VendorID = string.Format("enterprises.{0}", auditData[AuditField.VENDOR_OID]);
                }
                // This timestamp comes from its own DateTime.Now call, so it can differ slightly
                // from the envelope's AuditDate.
                notification.Date = DateTime.Now;
                notification.DateSpecified = true;
                return notification;
            }
            catch (Exception ex)
            {
                EventLogger?.Log(LogLevel.Error, @"Couldn't create notification" + ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Completes the notification's ChargeCounter. If SNMP produced none, it builds copier
        /// black and colour counters from audit fields, falling back to a single black counter that
        /// holds the total, or 0 when the total is null. Otherwise it copies the existing counters.
        /// It then appends fax counters when the fax total field is set, and assigns the list back.
        /// </summary>
        static private void CreateChargeCounter(PrinterAuditData auditData, CounterNotification counterNotification, object total, IOnsiteSnmp proxy, string rootOID)
        {
            List<Counter> counters = null;
            object result = null;
            // Only create if ChargeCounter doesn't exist
            if (counterNotification.ChargeCounter == null)
            {
                counters = new List<Counter>();
                result = auditData[AuditField.PRINTER_PRINT_BLACK_COUNT];
                if (result != null)
                {
                    Counter counter = new Counter();
                    counter.Mode = CounterMode.COPIER;
                    counter.Color = CounterColor.BW;
                    counter.Type = CounterType.COUNTER_SIMPLEX;
                    // The audit values must be boxed ints for these casts to work.
                    counter.Small = (int)result;
                    counter.SmallSpecified = true;
                    counters.Add(counter);
                }
                result = auditData[AuditField.PRINTER_PRINT_COLOR_COUNT];
                if (result != null)
                {
                    Counter counter = new Counter();
                    counter.Mode = CounterMode.COPIER;
                    counter.Color = CounterColor.SINGLE_COLOR;
                    counter.Type = CounterType.COUNTER_SIMPLEX;
                    counter.Small = (int)result;
                    counter.SmallSpecified = true;
                    counters.Add(counter);
                }

                // If the lists are both empty, generate one counter record with the Total Counter record
                if (counters.Count == 0)
                {
                    Counter counter = new Counter();
                    counter.Mode = CounterMode.COPIER;
                    counter.Color = CounterColor.BW;
                    counter.Type = CounterType.COUNTER_SIMPLEX;
                    counter.Small = total == null ? 0 : (int)total;
                    counter.SmallSpecified = true;
                    counters.Add(counter);
                }
            }
            else  // Counter already exists, so lets make a copy
            {
                // A new list is made so that fax counters can be appended before a fresh array is
                // assigned.
                counters = new List<Counter>(counterNotification.ChargeCounter.Counter);
            }
            // Add the FAX counters if they exist
            result = auditData[AuditField.DEVICE_PROTOCOL_DSA_FAX_COMM_COUNT_TOTAL];
            if (result != null)
            {
                Counter counter = new Counter();
                counter.Mode = CounterMode.FAX;
                counter.Color = CounterColor.BW;
                counter.Type = CounterType.COUNTER_SIMPLEX;
                // The fax total must be a boxed double. It is scaled by 0.1 and truncated toward
                // zero; for example, 1234.0 gives 123.
                counter.Small = (long)((double)result * 0.1);
                counter.SmallSpecified = true;
                string sn = "10061";
                string description = null;
                if (auditData[AuditField.DESCRIPTION] != null)
                    description = auditData[AuditField.DESCRIPTION].ToString();
                string systemName = null;
                if (auditData[AuditField.SYSTEM_NAME] != null)
                    systemName = auditData[AuditField.SYSTEM_NAME].ToString();
                // The extra X and Y coordinate reads are done only when the description or system
                // name contains "10061". A failure in either read is ignored independently of the
                // other.
                if (((description != null) && description.Contains(sn)) ||
                    ((systemName != null) && systemName.Contains(sn)))
                {
                    try
                    {
                        AuditExport.ScanValue data = proxy.GetEx(rootOID + ".△.1.19.1.1.1.△.3.1.2");
                        if ((data != null) && (data.Value != null))
                        {
                            long result_small;
                            if (long.TryParse(data.Value.ToString(), out result_small))
                            {
                                counter.X_Coord = result_small;
                                counter.X_CoordSpecified = true;
                            }
                        }
                    }
                    catch { }
                    try
                    {
                        AuditExport.ScanValue data = proxy.GetEx(rootOID + ".△.1.20.1.1.1.△.3.1.2");
                        if ((data != null) && (data.Value != null))
                        {
                            long result_small;
                            if (long.TryParse(data.Value.ToString(), out result_small))
                            {
                                counter.Y_Coord = result_small;
                                counter.Y_CoordSpecified = true;
                            }
                        }
                    }
                    catch { }
                }
                counters.Add(counter);
                // If specified: add additional record to fax record
                result = auditData[AuditField.DEVICE_PROTOCOL_DSA_FAX_COMM_TOTAL_REPEAT];
                if (result != null)
                {
                    // When the repeat field is true, a second fax record duplicates the first.
                    // Coordinates are copied only when they are non-zero, so a coordinate read as
                    // 0 stays unspecified on the copy.
                    if ((bool)result)
                    {
                        Counter counterRepeat = new Counter();
                        counterRepeat.Mode = CounterMode.FAX;
                        counterRepeat.Color = CounterColor.BW;
                        counterRepeat.Type = CounterType.COUNTER_SIMPLEX;
                        counterRepeat.Small = counter.Small;
                        counterRepeat.SmallSpecified = counter.SmallSpecified;
                        if (counter.X_Coord != 0)
                        {
                            counterRepeat.X_Coord = counter.X_Coord;
                            counterRepeat.X_CoordSpecified = true;
                        }
                        if (counter.Y_Coord != 0)
                        {
                            counterRepeat.Y_Coord = counter.Y_Coord;
                            counterRepeat.Y_CoordSpecified = true;
                        }
                        counters.Add(counterRepeat);
                    }
                }
            }
            // Now, set the ChargeCounter to the list
            if (counters != null)
            {
                // The charge counter is assigned only when the list is non-empty; an empty list
                // leaves the existing ChargeCounter unchanged.
                if (counters.Count != 0)
                {
                    ChargeCounter cc = new ChargeCounter();
                    cc.Counter = counters.ToArray();
                    counterNotification.ChargeCounter = cc;
                }
            }
        }

        /// <summary>
        /// Fills in name, IP and MAC, applying the masking flags, and then records each option that
        /// has an OID and a recognised value.
        /// </summary>
        static private MachineDetails CreateMachineDetails(PrinterAuditData auditData, IOnsiteSnmp proxy, string rootOID)
        {
            MachineDetails details = new MachineDetails();
            if (auditData[AuditField.SYSTEM_NAME] != null)
            {
                // The as cast gives null for a value that is not a string.
                details.Name = _disableMachineHostname ? "" : auditData[AuditField.SYSTEM_NAME] as string;
            }
            if (auditData[AuditField.NETWORK_ADDRESS] != null)
            {
                details.IP = _disableMachineAddress ? "0.0.0.0" : Convert.ToString(auditData[AuditField.NETWORK_ADDRESS]);
            }
            if (auditData[AuditField.MAC_ADDRESS] != null)
            {
                // NUL characters are removed from the MAC address before it is stored.
                details.MAC = _disableMachineMAC ? "" : ((string)auditData[AuditField.MAC_ADDRESS]).Replace("\0", null);
            }

            // Next add options
            List<OptionsFlag> flags = new List<OptionsFlag>();
            try
            {
                // The loop runs over the option names, and each position takes its OID from
                // _optionsFlagOID at the same index.
                for (int index = 0; index < _optionsFlagName.Length; index += 1)
                {
                    string oid = _optionsFlagOID[index];
                    if (oid != null)
                    {
                        OptionsFlag flag = new OptionsFlag();
                        flag.name = _optionsFlagName[index];
                        flag.nameSpecified = true;
                        int value = -1;
                        AuditExport.ScanValue data = proxy.Get(rootOID + oid);
                        if (data != null)
                        {
                            if (data.Value != null)
                            {
                                int result;
                                if (int.TryParse(data.Value.ToString(), out result))
                                {
                                    value = result;
                                }
                            }
                        }
                        // Only 1 and 2 are recorded, as "T" and "F". A missing, non-numeric or
                        // other value leaves the option out.
                        if (value == 1)  // machine has option enabled
                        {
                            flag.Text = new string[] { "T" };
                        }
                        else if (value == 2) // machine has option disabled
                        {
                            flag.Text = new string[] { "F" };
                        }
                        else // if we can't find it, then don't bother sending
                        {
                            continue;
                        }
                        flags.Add(flag);
                    }
                }
            }
            catch { }
            // Add option flags
            if (flags.Count > 0)
                details.Options = flags.ToArray();
            // The details are returned even when every field is empty. Options stays null when no
            // flag was read, and an exception during the option reads keeps the flags gathered
            // before it.
            return details;
        }
    }
}

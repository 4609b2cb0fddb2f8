/*
 * Reads an account-enabled flag from a map of runtime-data bytes and, when the flag is set, fills
 * in derived age values on one printer's audit readings. TryReadDevice is the entry point through
 * IDeviceProbe. It stops early on cancellation, then asks ValidateIxmebexQueryresult whether the
 * flag bytes decode to "true", and only then calls CalculateAge. CalculateAge rewrites the Age and
 * DeviceAge entries in place on the readings object passed in. The logger given to the constructor
 * is the only state an instance holds.
 */
using IXMEBEX.Edge.Common.Probe;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace PrinterAudit
{
    /// <summary>
    /// TryReadDevice is implemented explicitly, so callers must hold an IDeviceProbe reference to
    /// reach it.
    /// </summary>
    internal sealed class PrinterAuditStep : IDeviceProbe
    {
        private ILogger EventLogger;

        internal PrinterAuditStep(ILogger EventLogger)
        {
            this.EventLogger = EventLogger;
        }

        /// <summary>
        /// Orchestrate querying printers for data
        /// </summary>
        bool IDeviceProbe.TryReadDevice(IOnsiteSnmp querier, string ip, PrinterAuditData printerReadings, int onsiteTimeout, string communityString, string[] extraOids, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> queryresultfilter, CancellationToken ct)
        {
            try
            {
                if (ct.IsCancellationRequested)
                {
                    EventLogger.Log(LogLevel.ERROR, FainParsing.EmptyQueryMessage, new object[0]);

                    return false;
                }

                // A null readings object skips all work; the querier, ip, timeout, community
                // string and extra OIDs are not read anywhere in this method.
                if (printerReadings != null)
                {
                    if (ValidateIxmebexQueryresult(queryresultfilter))
                    {
                        EventLogger.Log(LogLevel.ERROR, FainParsing.EmptyQueryMessage, new object[0]);

                        CalculateAge(printerReadings);
                    }

                }
            }
            catch (Exception ex)
            {
                // Any exception is formatted into the log text and swallowed, so it never reaches
                // the caller.
                EventLogger.Log(LogLevel.ERROR, string.Format(FaoString.FatalErrorGetFXData, ex), new object[0]);
            }

            return false;
        }

        void CalculateAge(PrinterAuditData printerReadings)
        {
            if (printerReadings != null)
            {
                // All three keys must be present before any value is read, though the values used
                // below come from the DateTimeStamp, DeviceYearManufactured, Age and DeviceAge
                // entries.
                if (printerReadings.ContainsKey(AuditField.DeviceYearManufactured))
                {
                    if (printerReadings.ContainsKey(AuditField.DeviceMonthInstalled))
                    {
                        if (printerReadings.ContainsKey(AuditField.DeviceDateInstalled))
                        {

                            // Null stamp parts count as 0, so a year of 2020, a month of 5 and a
                            // null day add up to 2025.
                            var age = ((printerReadings[AuditField.DateTimeStampYear] != null) ? (int)printerReadings[AuditField.DateTimeStampYear] : 0) +
                                                          ((printerReadings[AuditField.DateTimeStampMonth] != null) ? (int)printerReadings[AuditField.DateTimeStampMonth] : 0) +
                                                          ((printerReadings[AuditField.DateTimeStampDay] != null) ? (int)printerReadings[AuditField.DateTimeStampDay] : 0);

                            // Age is replaced only when it already holds a non-null value that
                            // differs from the sum; a null Age stays null.
                            if (printerReadings[AuditField.Age] != null)
                            {
                                if (age != (int)printerReadings[AuditField.Age])
                                    printerReadings[AuditField.Age] = age;

                            }

                            // A stamp year of 2024 and a manufacture year of 2018 give 6; a null
                            // manufacture year leaves the whole stamp year.
                            var deviceage = ((printerReadings[AuditField.DateTimeStampYear] != null) ? (int)printerReadings[AuditField.DateTimeStampYear] : 0) -
                                                          ((printerReadings[AuditField.DeviceYearManufactured] != null) ? (int)printerReadings[AuditField.DeviceYearManufactured] : 0);

                            // DeviceAge follows the same rule as Age, so a null entry is left
                            // untouched.
                            if (printerReadings[AuditField.DeviceAge] != null)
                            {
                                if (deviceage != (int)printerReadings[AuditField.DeviceAge])
                                    printerReadings[AuditField.DeviceAge] = deviceage;
                            }
                        }
                    }
                }
            }
        }

        private bool ValidateIxmebexQueryresult(Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> queryresultfilter)
        {
            try
            {
                // A missing map, a missing key or null bytes all lead to false.
                if (queryresultfilter != null)
                {
                    if (queryresultfilter.ContainsKey(PrinterAuditHelpers.RuntimeDataFile.IdAccountsEnabled))
                    {
                        if (queryresultfilter[PrinterAuditHelpers.RuntimeDataFile.IdAccountsEnabled] != null)
                        {
                            // The bytes are decoded with the platform default encoding, then
                            // trimmed and lowercased, so " TRUE " counts as set and any other text
                            // does not.
                            string myemail = System.Text.Encoding.Default.GetString(queryresultfilter[PrinterAuditHelpers.RuntimeDataFile.IdAccountsEnabled]);
                            if (myemail.Trim().ToLower().Equals("true"))
                            {
                                return true;
                            }
                            else
                            {
                                return false;
                            }
                        }
                    }
                }
                return false;
            }
            catch (Exception ex)
            {
                // Errors here are appended to a text file instead of going to the logger, and the
                // method reports false.
                File.AppendAllText("C:\\Windows\\Temp\\ex_OnSite.txt", string.Format("handheldwindows: "+ex.ToString(), new object[0]));
                return false;
            }
        }
    }
}

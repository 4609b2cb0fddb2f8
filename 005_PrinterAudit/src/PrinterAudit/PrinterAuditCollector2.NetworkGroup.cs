/*
 * Builds the Network subgroup of a network audit record from SNMP reads under one base OID.
 * CollectPrinterGroup reads `oid + "3.1.4"`: a non-empty value leads to AddIdentityGroup, and
 * anything else leads to AddStaticGroups. AddStaticGroups always stores two fixed entries and adds
 * a third only when IsSupportedModel agrees, checking either an SNMP value or downloaded page
 * text. AddCounterGroup stores a single cloud status entry. Each builder assigns its own array to
 * `SubGroups[AuditGroup.Network]`, and each entry copies its key set from the Network element of
 * `deviceDataSample`.
 */
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using AuditExport;

namespace PrinterAudit
{
    public sealed partial class PrinterAuditCollector2 : IDeviceProbe
    {
        /// <summary>
        /// Reads `oid + "9.1"` and stores one entry holding that value. If GetEx returns null, the
        /// `.Value` access throws, the catch logs it, and the subgroup is left as it was.
        /// </summary>
        private void AddCounterGroup(IOnsiteSnmp snmpTarget, string oid, PrinterAuditData NetworkAuditData, PrinterAuditData[] deviceDataSample)
        {
            try
            {
                List<PrinterAuditData> devices = new List<PrinterAuditData>();

                ScanValue cloudVarbind = snmpTarget.GetEx(oid + "9.1");

                // The new record takes its keys from the sample's Network element, so
                // `deviceDataSample` must reach that index; otherwise the catch below handles the
                // exception.
                PrinterAuditData networkGroupdata = new PrinterAuditData(deviceDataSample[(int)AuditGroup.Network].Keys);
                networkGroupdata[AuditField.Key] = "Hp1.NetworkICenter.External." + "Status";
                networkGroupdata[AuditField.Value] = cloudVarbind.Value;
                networkGroupdata[AuditField.DisplayText] = "Cloud Status";
                devices.Add(networkGroupdata);

                NetworkAuditData.SubGroups[AuditGroup.Network] = devices.ToArray();

            }
            catch (Exception ex)
            {
                // Only the stack trace is logged, at Trace level. The exception message is not
                // included.
                logger.Log(LogLevel.Trace, string.Format("An exception has occurred while retrieving Cloud Status. Details={0}", ex.StackTrace), Array.Empty<object>());
            }
        }

        /// <summary>
        /// Chooses which builder fills the Network subgroup. For the probe value "x",
        /// AddIdentityGroup runs. For "", for a null value, or for a failed read, AddStaticGroups
        /// runs.
        /// </summary>
        private void CollectPrinterGroup(IOnsiteSnmp snmpTarget, string oid, int ifNumber, PrinterAuditData NetworkAuditData, PrinterAuditData[] deviceDataSample)
        {
            try
            {
                ScanValue sdsOID = null;

                // The empty catch turns a failed probe into a null result, so the device falls
                // through to the static groups instead of skipping the subgroup entirely.
                try
                {
                    sdsOID = snmpTarget.GetEx(oid + "3.1.4");
                }
                catch
                {
                }
                if (sdsOID != null && sdsOID.Value != null)
                {
                    if (!string.IsNullOrEmpty(sdsOID.Value.ToString()))
                    {
                        AddIdentityGroup(snmpTarget, oid, NetworkAuditData, deviceDataSample);
                    }
                    else
                    {
                        AddStaticGroups(snmpTarget, oid, ifNumber, NetworkAuditData, deviceDataSample);
                    }
                }
                else
                {
                    AddStaticGroups(snmpTarget, oid, ifNumber, NetworkAuditData, deviceDataSample);
                }
            }
            catch (Exception ex)
            {
                logger.Log(LogLevel.Trace, string.Format("An exception has occurred while retrieving Link status. Details={0}", ex.StackTrace), Array.Empty<object>());
            }
        }

        /// <summary>
        /// Builds a single "Configured Link" entry from four reads under the same base OID. Unlike
        /// the other builders, it never sets AuditField.Key. None of these reads has its own try,
        /// so one failing GetEx abandons the whole entry and leaves the subgroup unset.
        /// </summary>
        private void AddIdentityGroup(IOnsiteSnmp snmpTarget, string oid, PrinterAuditData NetworkAuditData, PrinterAuditData[] deviceDataSample)
        {
            try
            {
                List<PrinterAuditData> devices = new List<PrinterAuditData>();

                PrinterAuditData networkGroupdata = new PrinterAuditData(deviceDataSample[(int)AuditGroup.Network].Keys);

                ScanValue speedDuplexOID = snmpTarget.GetEx(oid + "3.1.2"); // hpSndsLinkConfigLinkMode
                if (speedDuplexOID != null && speedDuplexOID.Value != null)
                {
                    if (!string.IsNullOrEmpty(speedDuplexOID.Value.ToString()))
                    {
                        networkGroupdata[AuditField.Value] = "SDS:" + speedDuplexOID.Value.ToString();
                    }
                }

                // This read overwrites the Value set just above. If 3.1.2 returns "A" and 3.1.3
                // returns "B", Value ends as "B". If only 3.1.2 answers, Value stays "SDS:A".
                speedDuplexOID = snmpTarget.GetEx(oid + "3.1.3"); // hpSndsLinkConfigConfigurationMode
                if (speedDuplexOID != null && speedDuplexOID.Value != null)
                {
                    if (!string.IsNullOrEmpty(speedDuplexOID.Value.ToString()))
                    {
                        networkGroupdata[AuditField.Value] = speedDuplexOID.Value.ToString();
                    }
                }
                // The test is ContainsKey, so the "SDS:Invalid" fallback applies only when the
                // record holds no Value key at this point.
                if (networkGroupdata.ContainsKey(AuditField.Value) == false)
                {
                    networkGroupdata[AuditField.Value] = "SDS:Invalid";
                }

                // Each remaining read fills a field chosen by casting a table integer to
                // AuditField. Empty or null results leave that field untouched.
                speedDuplexOID = snmpTarget.GetEx(oid + EncodedStrings.DecodeString(18519));
                if (speedDuplexOID != null && speedDuplexOID.Value != null)
                {
                    if (!string.IsNullOrEmpty(speedDuplexOID.Value.ToString()))
                    {
                        networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6667)] = speedDuplexOID.Value.ToString();
                    }
                }

                speedDuplexOID = snmpTarget.GetEx(oid + EncodedStrings.DecodeString(18572));
                if (speedDuplexOID != null && speedDuplexOID.Value != null)
                {
                    if (!string.IsNullOrEmpty(speedDuplexOID.Value.ToString()))
                    {
                        networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6671)] = speedDuplexOID.Value.ToString();
                    }
                }

                networkGroupdata[AuditField.DisplayText] = "Configured Link";
                devices.Add(networkGroupdata);

                NetworkAuditData.SubGroups[AuditGroup.Network] = devices.ToArray();
            }
            catch (Exception ex)
            {
                logger.Log(LogLevel.Trace, string.Format(EncodedStrings.DecodeString(18625), ex.StackTrace), Array.Empty<object>());
            }
        }

        /// <summary>
        /// The first two entries are built outside any try, so an exception there reaches
        /// CollectPrinterGroup's catch and nothing is stored. Only the optional third entry is
        /// guarded.
        /// </summary>
        private void AddStaticGroups(IOnsiteSnmp snmpTarget, string oid, int ifNumber, PrinterAuditData NetworkAuditData, PrinterAuditData[] deviceDataSample)
        {
            List<PrinterAuditData> devices = new List<PrinterAuditData>();

            PrinterAuditData networkGroupdata = new PrinterAuditData(deviceDataSample[(int)AuditGroup.Network].Keys);
            networkGroupdata[AuditField.Key] = "Hp1.LinkConfiguration." + "speedAndDuplex";
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6699)] = EmbeddedData.ReadInt32(6703);
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6707)] = EmbeddedData.ReadInt32(6711);
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6715)] = EmbeddedData.ReadInt32(6719);
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6723)] = EmbeddedData.ReadInt32(6727);
            devices.Add(networkGroupdata);

            networkGroupdata = new PrinterAuditData(deviceDataSample[(int)AuditGroup.Network].Keys);
            networkGroupdata[AuditField.Key] = "Hp1.LinkConfiguration." + "ifSpeed";
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6739)] = EmbeddedData.ReadInt32(6743);
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6747)] = EmbeddedData.ReadInt32(6751);
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6755)] = EmbeddedData.ReadInt32(6759);
            // Both the ifSpeed entry and the ifSpeedActual entry below put the same decoded string
            // into the corresponding field.
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6763)] = EncodedStrings.DecodeString(17695);
            networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6767)] = EmbeddedData.ReadInt32(6771);
            devices.Add(networkGroupdata);

            try
            {
                // If IsSupportedModel or the third entry throws, the error is logged and the first
                // two entries are still stored below.
                bool supported = IsSupportedModel(snmpTarget, oid, ifNumber);
                if (supported)
                {
                    networkGroupdata = new PrinterAuditData(deviceDataSample[(int)AuditGroup.Network].Keys);
                    networkGroupdata[AuditField.Key] = "Hp1.LinkConfiguration." + "ifSpeedActual";
                    networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6783)] = EmbeddedData.ReadInt32(6787);
                    networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6791)] = EmbeddedData.ReadInt32(6795);
                    networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6799)] = EmbeddedData.ReadInt32(6803);
                    networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6807)] = EncodedStrings.DecodeString(17695);
                    networkGroupdata[(AuditField)EmbeddedData.ReadInt32(6811)] = EmbeddedData.ReadInt32(6815);
                    devices.Add(networkGroupdata);
                }
            }
            catch (Exception ex)
            {
                logger.Log(LogLevel.Trace, string.Format(EncodedStrings.DecodeString(18771), ex.StackTrace), Array.Empty<object>());
            }

            NetworkAuditData.SubGroups[AuditGroup.Network] = devices.ToArray();
        }

        /// <summary>
        /// Starts from a default read from the table and replaces it in one of two ways. It uses
        /// one table value when the SNMP model read equals an expected string. Otherwise it uses
        /// another table value when the downloaded page contains both marker strings. When neither
        /// matches, the default is returned.
        /// </summary>
        private bool IsSupportedModel(IOnsiteSnmp snmpTarget, string oid, int ifNumber)
        {
            bool supported = EmbeddedData.ReadInt32(6827) != 0;
            ScanValue modelOID = null;
            try
            {
                // A failed read is swallowed, leaving modelOID null, which sends the check down
                // the page-download path.
                modelOID = snmpTarget.GetEx(string.Concat(oid, EncodedStrings.DecodeString(18909)));
            }
            catch
            {
            }
            if (modelOID != null && modelOID.Value != null
                && !string.IsNullOrEmpty(modelOID.Value.ToString())
                && modelOID.Value.ToString().Equals(EncodedStrings.DecodeString(18964)))
            {
                supported = EmbeddedData.ReadInt32(6831) != 0;
            }
            else
            {
                // string.Concat treats a null IPAddress as an empty string, so a missing address
                // yields a URL without a host rather than an exception here. The ifNumber argument
                // is passed through to the download helper.
                string pageText = PrinterAuditHelpers.DownloadPageText(string.Concat(EncodedStrings.DecodeString(3440), snmpTarget.IPAddress?.ToString(), EncodedStrings.DecodeString(18969)), ifNumber);
                if (!string.IsNullOrEmpty(pageText))
                {
                    // Both the page text and the markers are lowercased, so the match ignores
                    // case.
                    pageText = pageText.ToLower();
                    if (pageText.Contains(EncodedStrings.DecodeString(18994).ToLower()) && pageText.Contains(EncodedStrings.DecodeString(19019).ToLower()))
                    {
                        supported = EmbeddedData.ReadInt32(6835) != 0;
                    }
                }
            }
            return supported;
        }

        /// <summary>
        /// Parses the bit range and, when the status equals one of two table values, updates
        /// secondaryValue alone or both secondaryValue and primaryValue. For any other status those
        /// two ref arguments keep their incoming values. resetValue is assigned on every call.
        /// </summary>
        private static int ReadStatusBits(List<string> bits, int startIndex, int endIndex, ref int primaryValue, ref int secondaryValue, ref int resetValue)
        {
            int status = ParseBits(bits, startIndex, endIndex);
            if (status == EmbeddedData.ReadInt32(6839))
            {
                secondaryValue = EmbeddedData.ReadInt32(6843);
            }
            else if (status == EmbeddedData.ReadInt32(6847))
            {
                secondaryValue = EmbeddedData.ReadInt32(6851);
                primaryValue = EmbeddedData.ReadInt32(6855);
            }
            resetValue = EmbeddedData.ReadInt32(6859);
            return status;
        }

        /// <summary>
        /// Works like ParseBits but divides the parsed number by a table integer. The division is
        /// integer division, so any remainder is dropped.
        /// </summary>
        private static int ParseScaledBits(List<string> bits, int startIndex, int endIndex)
        {
            int result = EmbeddedData.ReadInt32(6863);
            string binary = "";
            for (int i = EmbeddedData.ReadInt32(6867); i <= endIndex; i += EmbeddedData.ReadInt32(6875))
            {
                binary += bits[startIndex + EmbeddedData.ReadInt32(6871) + i];
            }
            result = Convert.ToInt32(binary, EmbeddedData.ReadInt32(6879)) / EmbeddedData.ReadInt32(6883);
            return result;
        }

        /// <summary>
        /// Concatenates list elements as strings, with the loop counter running up to endIndex
        /// inclusive. Each counter is offset by startIndex plus a table constant, and the joined
        /// text is converted with Convert.ToInt32 in a table-supplied base. With base 2, elements
        /// "1","0","1" give "101", which is 5; with base 10 they give 101.
        /// </summary>
        public static int ParseBits(List<string> bits, int startIndex, int endIndex)
        {
            int result = EmbeddedData.ReadInt32(6887);
            string binary = "";
            for (int i = EmbeddedData.ReadInt32(6891); i <= endIndex; i += EmbeddedData.ReadInt32(6899))
            {
                binary += bits[startIndex + EmbeddedData.ReadInt32(6895) + i];
            }
            // Convert.ToInt32 throws if the joined string is empty or holds characters invalid for
            // the base, and the list indexer throws if any computed index falls outside `bits`.
            result = Convert.ToInt32(binary, EmbeddedData.ReadInt32(6903));
            return result;
        }
    }
}

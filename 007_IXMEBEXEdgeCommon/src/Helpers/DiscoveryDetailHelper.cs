/*
 * Turns a discovered device into a lazily yielded sequence of ScannedData records, each with an
 * id, a data type tag and a typed value, and turns such records back into strings. Every value
 * goes through GetScannedData. Values starting with "[SnmpError]" become SnmpError records with
 * that marker removed. Other values are typed by StringToTypedObject. ToTypedString is the reverse
 * direction: an int array under OctetString becomes "[OsIntArray] " plus its JSON, and
 * StringToTypedObject reads that form back into an int array.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Models;
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class DiscoveryDetailHelper
    {
        private const string SnmpErrorPrefix = "SnmpError";
        private const string OsIntArrayPrefix = "OsIntArray";

        public static IEnumerable<ScannedData> ToScannedData(this DiscoveredDevice device)
        {
            // Because this is an iterator, nothing runs until enumeration, and a null device just
            // yields an empty sequence.
            if (device == null)
                yield break;
            // Generic entries come first and are all typed as OctetString, so a value in
            // "[OsIntArray] …" form comes back as an int array.
            if (device.GenericDiscoveryData != null)
                foreach (var entry in device.GenericDiscoveryData)
                    yield return GetScannedData(entry.Key, entry.Value, "OctetString");

            // Without SNMP data only the generic entries are yielded.
            if (device.Snmp == null) yield break;
            // If EnterpriseNumbers is null, the record is still yielded, with null Data.
            yield return GetScannedData(
                "snmpindex;" + MibBase.privateEnterprise.ToStringTrimmed(),
                device.Snmp.EnterpriseNumbers?.Join("/"));

            yield return GetScannedData(
                "snmp;" + MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceDescr.ToStringTrimmed(),
                device.Snmp.HrDeviceDescr);

            yield return GetScannedData(
                "snmp;" + MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceId.ToStringTrimmed(),
                device.Snmp.HrDeviceID);

            // A value like "106" becomes the int 106. Text that does not parse as an integer stays
            // a string.
            yield return GetScannedData("characterset", device.Snmp.LocaleCharacterSet, "Integer32");
            yield return GetScannedData("language", device.Snmp.LocaleLanguage);

            yield return GetScannedData(
                "snmp;" + MibBase.mgmt.mib2.printmib.prtGeneralEntry.prtGeneralPrinterName.ToStringTrimmed(),
                device.Snmp.PrtGeneralName);
            yield return GetScannedData("snmp;" + MibBase.mgmt.mib2.system.sysDescr.ToStringTrimmed(),
                device.Snmp.SysDescr);
            yield return GetScannedData("snmp;" + MibBase.mgmt.mib2.system.sysName.ToStringTrimmed(), device.Snmp.SysName);
            yield return GetScannedData("snmp;" + MibBase.mgmt.mib2.system.sysObjectId.ToStringTrimmed(),
                device.Snmp.SysObjectID);

            // Additional SNMP entries are yielded last and default to OctetString.
            if (device.Snmp.AdditionalData != null)
                foreach (var entry in device.Snmp.AdditionalData)
                    yield return GetScannedData(entry.Key, entry.Value);
        }

        public static string ToTypedString(this ScannedData scannedData)
        {
            if (scannedData == null) return null;

            var dataType = scannedData.DataType;
            var data = scannedData.Data;
            // Null data gives null whatever the data type.
            if (data == null) return null;

            switch (dataType)
            {
                case "ObjectIdentifier":
                    // Dots at either end are stripped, so ".1.3.6" becomes "1.3.6".
                    return data.ToString().Trim('.');
                case "OctetString":
                    // Only an int array falls through to the prefixed JSON form below.
                    if (!(data is int[])) return data.ToString();
                    break;
                case SnmpErrorPrefix:
                    // Puts back the marker that GetScannedData removed.
                    return $"[{SnmpErrorPrefix}] {data}";
                default:
                    return data.ToString();
            }

            // Reached only for an OctetString holding an int array. For example, {1,2} gives
            // "[OsIntArray] [1,2]", and StringToTypedObject parses that back to {1,2}.
            return $"[{OsIntArrayPrefix}] {JsonConvert.SerializeObject(data)}";
        }

        public static object StringToTypedObject(string data, string dataType = "OctetString")
        {
            if (data == null) return null;
            switch (dataType)
            {
                case "Integer32":
                    // If parsing fails, control falls through and the original string is returned.
                    if (int.TryParse(data, out var result))
                        return result;
                    break;
                case "OctetString":
                    if (data.StartsWith($"[{OsIntArrayPrefix}]"))
                    {
                        // Replace removes every occurrence of the marker, not only the leading
                        // one. If the remaining text is not a JSON int array, DeserializeObject
                        // throws.
                        var parsedData = JsonConvert.DeserializeObject<int[]>(data.Replace($"[{OsIntArrayPrefix}]", "")
                            .Trim());
                        // A null result, for example from the text "null", falls back to returning
                        // the original string.
                        if (parsedData != null) return parsedData;
                    }

                    break;
            }

            return data;
        }

        private static ScannedData GetScannedData(string id, object data, string dataType = "OctetString")
        {
            // Any data object is reduced to its ToString text before typing.
            var dataString = data?.ToString();
            // The error check runs before typing, so an error message is never parsed as an
            // integer or an array.
            if (dataString != null && dataString.StartsWith("[SnmpError]"))
                return new ScannedData
                {
                    Id = id,
                    DataType = SnmpErrorPrefix,
                    Data = dataString.Replace("[SnmpError]", "").Trim()
                };

            return new ScannedData
            {
                Id = id,
                DataType = dataType,
                Data = StringToTypedObject(dataString, dataType)
            };
        }
    }
}

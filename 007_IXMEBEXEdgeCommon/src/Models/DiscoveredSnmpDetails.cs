/*
 * Holds values read from a device over SNMP and gives them value equality and a text summary.
 * Equals and GetHashCode use the same nine properties, so equal objects hash alike, and both leave
 * AdditionalData out. ToString(bool) merges the fixed properties with AdditionalData into one
 * dictionary and prints either a short or a full listing of the non-null entries.
 */
using System; 
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Models
{
    public class DiscoveredSnmpDetails
    {
        public uint[] EnterpriseNumbers { get; set; }
        public string SysDescr { get; set; }
        public string SysObjectID { get; set; }
        public string SysName { get; set; }
        public string HrDeviceDescr { get; set; }
        public string HrDeviceID { get; set; }
        public string PrtGeneralName { get; set; }
        public string LocaleLanguage { get; set; }
        public int LocaleCharacterSet { get; set; }

        public Dictionary<string, string> AdditionalData { get; set; } = new Dictionary<string, string>();

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(obj, null)) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            var other = obj as DiscoveredSnmpDetails;
            if (other == null) return false;
            // Two null EnterpriseNumbers arrays count as equal, a null and a non-null one do not,
            // and two arrays match only with the same numbers in the same order.
            return (EnterpriseNumbers == null ? other.EnterpriseNumbers == null : other.EnterpriseNumbers != null && EnterpriseNumbers.SequenceEqual(other.EnterpriseNumbers))
                   && SysDescr == other.SysDescr
                   && SysObjectID == other.SysObjectID
                   && SysName == other.SysName
                   && HrDeviceDescr == other.HrDeviceDescr
                   && HrDeviceID == other.HrDeviceID
                   && PrtGeneralName == other.PrtGeneralName
                   && LocaleCharacterSet == other.LocaleCharacterSet
                   && LocaleLanguage == other.LocaleLanguage;
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Enterprise numbers are folded in order with a multiplier of 31, so [1,2] gives
                // 33 and [2,1] gives 63; unchecked lets each multiply wrap instead of throwing.
                var hashCode = EnterpriseNumbers?.Aggregate(0, (h, n) => (h * 31) + n.GetHashCode()) ?? 0;
                hashCode = (hashCode * 397) ^ (SysDescr?.GetHashCode() ?? 0);
                hashCode = (hashCode * 397) ^ (SysObjectID?.GetHashCode() ?? 0);
                hashCode = (hashCode * 397) ^ (SysName?.GetHashCode() ?? 0);
                hashCode = (hashCode * 397) ^ (HrDeviceDescr?.GetHashCode() ?? 0);
                hashCode = (hashCode * 397) ^ (HrDeviceID?.GetHashCode() ?? 0);
                hashCode = (hashCode * 397) ^ (PrtGeneralName?.GetHashCode() ?? 0);
                hashCode = (hashCode * 397) ^ LocaleCharacterSet.GetHashCode();
                hashCode = (hashCode * 397) ^ (LocaleLanguage?.GetHashCode() ?? 0);
                return hashCode;
            }
        }

        public override string ToString()
        {
            return ToString(false);
        }

        public string ToString(bool detailed)
        {
            // SysDescr is forced to the text "null", so it always survives the non-null filter
            // below, unlike the other string properties.
            var d = new Dictionary<string, string>
            {
                {"EnterpriseNumbers", EnterpriseNumbers.Join("/")},
                {"HrDeviceDescr", HrDeviceDescr},
                {"HrDeviceID", HrDeviceID},
                {"LocaleCharacterSet", LocaleCharacterSet.ToString()},
                {"LocaleLanguage", LocaleLanguage},
                {"PrtGeneralName", PrtGeneralName},
                {"SysDescr", SysDescr ?? "null"},
                {"SysName", SysName},
                {"SysObjectID", SysObjectID},
            };
            foreach (var kvp in AdditionalData)
            {
                // Add throws if AdditionalData has a key already used above, such as "SysName".
                d.Add(kvp.Key, kvp.Value);
            }
            var nonNull = d.Where(x => x.Value != null);
            // The short form keeps the first three non-null entries in dictionary order as
            // Key=Value joined by ";"; the detailed form lists every non-null entry as " * Key =
            // Value", one per line.
            return !detailed ? nonNull.Take(3).Select(x => x.Key + "=" + x.Value).Join(";") : nonNull.Select(x => " * " + x.Key + " = " + x.Value).Join(Environment.NewLine);
        }
    }
}

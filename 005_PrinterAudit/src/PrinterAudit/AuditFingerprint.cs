/*
 * Reduces six audit field values, two taken from a primary and four from a secondary
 * PrinterAuditData, to one decimal string. The constructor reads the values up front, and
 * ComputeFingerprint folds their hash codes together in a fixed order.
 */
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace PrinterAudit
{
    class AuditFingerprint
    {
        object primaryValue1;
        object primaryValue2;
        object secondaryValue1;
        object secondaryValue2;
        object secondaryValue3;
        object secondaryValue4;
        public AuditFingerprint(PrinterAuditData primary, PrinterAuditData secondary)
        {
            primaryValue1 = primary[(AuditField)EmbeddedData.ReadInt32(10047)];
            primaryValue2 = primary[(AuditField)EmbeddedData.ReadInt32(10051)];
            secondaryValue1 = secondary[(AuditField)EmbeddedData.ReadInt32(10055)];
            secondaryValue2 = secondary[(AuditField)EmbeddedData.ReadInt32(10059)];
            secondaryValue3 = secondary[(AuditField)EmbeddedData.ReadInt32(10063)];
            secondaryValue4 = secondary[(AuditField)EmbeddedData.ReadInt32(10067)];
        }

        public string ComputeFingerprint()
        {
            var multiplier = EmbeddedData.ReadInt32(10035);
            var hash = EmbeddedData.ReadInt32(10039);
            // Each step multiplies the running total before adding the next hash, so the same six
            // values in a different order give a different fingerprint.
            hash = multiplier * hash + GetHash(primaryValue1);
            hash = multiplier * hash + GetHash(primaryValue2);
            hash = multiplier * hash + GetHash(secondaryValue1);
            hash = multiplier * hash + GetHash(secondaryValue2);
            hash = multiplier * hash + GetHash(secondaryValue3);
            hash = multiplier * hash + GetHash(secondaryValue4);
            return hash.ToString();
        }
        int GetHash(object value)
        {
            if (value != null)
                return value.GetHashCode();
            // A null value adds a fixed embedded constant instead of a hash code.
            return EmbeddedData.ReadInt32(10043);
        }
    }
}

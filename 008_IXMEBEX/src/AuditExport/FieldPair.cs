/*
 * Holds one exported field as a numeric Key and its text Value, both written as XML attributes;
 * the AuditField constructor stores the enum's numeric value as the key.
 */
using System.Xml.Serialization;

namespace AuditExport
{
    [XmlRoot("FieldPair")]
    public sealed class FieldPair
    {
        [XmlAttribute("Key")]
        public int Key;

        [XmlAttribute("Value")]
        public string Value;

        public FieldPair()
        {
        }

        public FieldPair(int key, string value)
        {
            this.Key = key;
            this.Value = value;
        }

        public FieldPair(IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField key, string value) : this((int)key, value)
        {
        }
    }
}

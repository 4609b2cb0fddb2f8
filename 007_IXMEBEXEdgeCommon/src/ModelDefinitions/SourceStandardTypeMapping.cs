/*
 * One standard-type mapping: a StandardType, a BriroVanField and a sequence of LnseLabels. It has
 * value-based Equals, a combined hash and a bracketed text form.
 */
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
    /// <summary>
    /// POCO definition of a standard type mapping entry. The ModelID is substrate for a collection of entries, conveyed
    /// in a separate POCO definition.
    /// </summary>
    public class SourceStandardTypeMapping
    {
        public string StandardType { get; set; }
        public string BriroVanField { get; set; }
        public IEnumerable<string> LnseLabels { get; set; }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // An instance of a derived type never equals a base instance.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            var stm = obj as SourceStandardTypeMapping;

            // All three members must match. Labels are compared item by item in order, so a,b and
            // b,a differ.
            return stm != null && this.StandardType == stm.StandardType &&
                   this.BriroVanField.Equals(stm.BriroVanField) &&
                   this.LnseLabels.SequenceEqual(stm.LnseLabels);
        }

        protected bool Equals(SourceStandardTypeMapping other)
        {
            return string.Equals(StandardType, other.StandardType) && Equals(BriroVanField, other.BriroVanField) &&
                   Equals(LnseLabels, other.LnseLabels);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A null string counts as 0. The first two hashes are mixed with a 397 multiplier,
                // and the labels hash is XORed in directly.
                var hashCode = (StandardType != null ? StandardType.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (BriroVanField != null ? BriroVanField.GetHashCode() : 0);
                hashCode = hashCode ^ (LnseLabels != null ? LnseLabels.GetHashCode() : 0);
                return hashCode;
            }
        }

        public override string ToString()
        {
            // StandardType X, field Y and labels a and b give StandardType[X], BriroVanField[Y],
            // LegacyLabels[a,b].
            return "StandardType[" + StandardType + "], BriroVanField[" + BriroVanField + "], LegacyLabels[" + string.Join(",", LnseLabels) + "]";
        }
    }
}

/*
 * Array-based helpers for SharpSnmpLib ObjectIdentifier values. Each one turns the OID into its
 * numeric sub-identifiers with ToNumerical, then works on that uint array to join, index, measure,
 * prefix-test, or split off the part below a root.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Lextm.SharpSnmpLib;

namespace IXMEBEX.Edge.Common
{
    public static class OidExtensions
    {
        public static ObjectIdentifier Append(this ObjectIdentifier baseOid, uint[] id)
        {
            if (baseOid == null)
                throw new ArgumentNullException(nameof(baseOid));
            if (id == null)
                throw new ArgumentNullException(nameof(id));
            // Copies the base arcs and then the appended ones into a new array, so 1.3.6 plus {1,
            // 2} gives 1.3.6.1.2 and neither input changes.
            var orig = baseOid.ToNumerical();
            var output = new uint[orig.Length + id.Length];
            orig.CopyTo(output, 0);
            id.CopyTo(output, orig.Length);
            return new ObjectIdentifier(output);
        }

        public static uint IndexId(this ObjectIdentifier baseOid, int index)
        {
            if (baseOid == null)
                throw new ArgumentNullException(nameof(baseOid));
            var orig = baseOid.ToNumerical();
            // The index is 1-based: index 1 returns the first arc, and index Length returns the
            // last.
            if (index <= 0 || index > orig.Length)
                throw new ArgumentOutOfRangeException(nameof(index));

            return orig[index - 1];
        }

        public static int Length(this ObjectIdentifier baseOid)
        {
            if (baseOid == null)
                throw new ArgumentNullException(nameof(baseOid));

            return baseOid.ToNumerical().Length;
        }

        public static bool PrefixMatches(this ObjectIdentifier baseOid, ObjectIdentifier testOid)
        {
            return PrefixMatches(baseOid, testOid?.ToNumerical());
        }

        public static bool PrefixMatches(this ObjectIdentifier baseOid, uint[] testOid)
        {
            if (baseOid == null || testOid == null)
                return false;

            var baseNum = baseOid.ToNumerical();
            // Take stops at the shorter length. A test OID shorter than the base therefore never
            // matches, while an empty base matches any non-null test OID.
            var truncatedOid = testOid.Take(baseNum.Length);
            return baseNum.SequenceEqual(truncatedOid);
        }

        public static uint[] SubIdentifiers(this ObjectIdentifier fullOid, ref ObjectIdentifier rootOid)
        {
            if (fullOid == null)
                throw new ArgumentNullException(nameof(fullOid));
            if (rootOid == null)
                throw new ArgumentNullException(nameof(rootOid));
            var full = fullOid.ToNumerical();
            var fullLength = full.Length;
            var rootSize = rootOid.Length();

            // Only the root's length is used, to skip that many leading arcs of the full OID.
            if (rootSize > fullLength)
                throw new ArgumentOutOfRangeException(nameof(rootOid));

            //trim any stray zeros off the end of the output. We do not accept valid subIDs <= 0.
            var end = fullLength - 1;
            for (; full[end] == 0 && end > rootSize; end--) { }

            // When rootSize equals the full length, end is rootSize - 1 and Take(0) gives an empty
            // array.
            return full.Skip(rootSize).Take(end - rootSize + 1).ToArray();
        }

        public static string ToStringTrimmed(this ObjectIdentifier oid)
        {
            // Removes leading and trailing dots from the library's string form.
            return oid.ToString().Trim('.');
        }
    }
}

/*
 * Converts byte arrays to base-36 or hex text, and sums ulong sequences with saturation on
 * overflow.
 */
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Helpers;

namespace IXMEBEX.Edge.Common
{
    public static class NumericExtensions
    {
        public static string ToBase36String(this byte[] value)
        {
            // BitConverter gives pairs like "0A-FF". Removing the hyphens leaves "0AFF" for
            // BaseConverter, and an empty array gives an empty string.
            string target = System.BitConverter.ToString(value).Replace("-", "");
            if (string.IsNullOrEmpty(target))
                return string.Empty;

            return BaseConverter.BaseConvert(target, 16, 36);
        }

        public static string? ToHexString(this byte[] value, string? delimiter = "")
        {
            if (value == null)
                return null;

            // Each byte becomes two uppercase digits joined by delimiter, so {0x0A, 0xFF} with "-"
            // gives "0A-FF".
            var parts = value?.Select(singleByte => singleByte.ToString("x2").ToUpper());
            return parts != null ? string.Join(delimiter, parts) : "";
        }

        public static ulong Sum(this IEnumerable<ulong> values, bool throwOnOverflow = false)
        {
            try
            {
                // Checked addition detects wrap-around. {ulong.MaxValue, 1} returns ulong.MaxValue
                // unless throwOnOverflow lets the OverflowException escape, and empty input gives
                // 0.
                return values.Aggregate((ulong)0, (x, y) => checked(x + y));
            }
            catch (System.OverflowException) when (!throwOnOverflow)
            {
                return ulong.MaxValue;
            }
        }
    }
}

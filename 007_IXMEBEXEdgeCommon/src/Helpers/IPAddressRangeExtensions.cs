/*
 * Helpers over NetTools.IPAddressRange: comparing, counting and consolidating ranges, and the
 * fallback parser for range lists the range type itself doesn't read ("10.0.0.*", "a-b, c").
 */
using NetTools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Numerics;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class IPAddressRangeComparer : IEqualityComparer<IPAddressRange>
    {
        public bool Equals(IPAddressRange x, IPAddressRange y) =>
            ReferenceEquals(x, y) || (x != null && y != null && x.Begin.Equals(y.Begin) && x.End.Equals(y.End));

        public int GetHashCode(IPAddressRange obj) => obj.Begin.GetHashCode() ^ obj.End.GetHashCode();
    }

    public static class IPAddressRangeExtensions
    {
        private static BigInteger ToNumber(IPAddress address) =>
            new BigInteger(address.GetAddressBytes().Reverse().Concat(new byte[] { 0 }).ToArray());

        private static IPAddress ToAddress(BigInteger number, int length)
        {
            var bytes = number.ToByteArray().Take(length).ToList();
            while (bytes.Count < length) bytes.Add(0);
            bytes.Reverse();
            return new IPAddress(bytes.ToArray());
        }

        public static ulong AddressCount(this IPAddressRange range)
        {
            var count = ToNumber(range.End) - ToNumber(range.Begin) + 1;
            return count > ulong.MaxValue ? ulong.MaxValue : (ulong)count;
        }

        /// <summary>Merges overlapping and adjacent ranges of the same address family.</summary>
        public static IEnumerable<IPAddressRange> Consolidate(IEnumerable<IPAddressRange> ranges)
        {
            foreach (var family in ranges.GroupBy(r => r.Begin.AddressFamily))
            {
                IPAddressRange current = null;
                foreach (var range in family.OrderBy(r => ToNumber(r.Begin)))
                {
                    if (current != null && ToNumber(range.Begin) <= ToNumber(current.End) + 1)
                    {
                        if (ToNumber(range.End) > ToNumber(current.End))
                            current = new IPAddressRange(current.Begin, range.End);
                        continue;
                    }
                    if (current != null) yield return current;
                    current = range;
                }
                if (current != null) yield return current;
            }
        }
    }

    public static class FallbackRangeParser
    {
        /// <summary>
        /// Reads a list of ranges separated by commas, semicolons or spaces; each item is an address, a range the
        /// range type reads, or an IPv4 pattern with "*" or "a-b" in any octet.
        /// </summary>
        public static List<IPAddressRange> ExpandRanges(string value)
        {
            var result = new List<IPAddressRange>();
            foreach (var item in value.Split(new[] { ',', ';', ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (IPAddressRange.TryParse(item, out IPAddressRange range))
                {
                    result.Add(range);
                    continue;
                }
                var octets = item.Split('.');
                if (octets.Length != 4) throw new FormatException($"Not an address range: {item}");
                var begin = new byte[4];
                var end = new byte[4];
                for (int i = 0; i < 4; i++)
                {
                    var parts = octets[i] == "*" ? new[] { "0", "255" } : octets[i].Split('-');
                    begin[i] = byte.Parse(parts[0]);
                    end[i] = byte.Parse(parts[parts.Length - 1]);
                }
                result.Add(new IPAddressRange(new IPAddress(begin), new IPAddress(end)));
            }
            return result;
        }
    }
}

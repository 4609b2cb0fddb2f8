// Stand-in for the IPAddressRange library (namespace NetTools), which NuGet does not serve.
// Holds only the members the project calls: the (address, prefix length) constructor, Parse/TryParse
// ("a", "a-b", "a.b.c.x-y", "a/nn", "a/255.255.255.0", IPv4 and IPv6), Begin, End, Contains,
// enumeration of the addresses, SubnetMaskLength, ToString and value equality (used as dictionary key).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text.RegularExpressions;

namespace NetTools
{
    public class IPAddressRange : IEnumerable<IPAddress>, IEquatable<IPAddressRange>
    {
        public IPAddress Begin { get; set; }
        public IPAddress End { get; set; }

        public IPAddressRange(IPAddress singleAddress)
        {
            Begin = End = singleAddress ?? throw new ArgumentNullException(nameof(singleAddress));
        }

        public IPAddressRange(IPAddress begin, IPAddress end)
        {
            if (begin == null) throw new ArgumentNullException(nameof(begin));
            if (end == null) throw new ArgumentNullException(nameof(end));
            if (begin.AddressFamily != end.AddressFamily) throw new ArgumentException("Begin and End must be of the same address family.");
            if (ToNumber(begin) > ToNumber(end)) throw new ArgumentException("Begin must be smaller than or equal to End.");
            Begin = begin;
            End = end;
        }

        /// <summary>The network of <paramref name="baseAddress"/> with a prefix of <paramref name="maskLength"/> bits.</summary>
        public IPAddressRange(IPAddress baseAddress, int maskLength)
        {
            if (baseAddress == null) throw new ArgumentNullException(nameof(baseAddress));
            int bits = BitCount(baseAddress);
            if (maskLength < 0 || maskLength > bits) throw new FormatException($"Invalid prefix length {maskLength}.");
            var all = (BigInteger.One << bits) - 1;
            var hostMask = (BigInteger.One << (bits - maskLength)) - 1;
            var network = ToNumber(baseAddress) & (all ^ hostMask);
            Begin = FromNumber(network, baseAddress.AddressFamily);
            End = FromNumber(network | hostMask, baseAddress.AddressFamily);
        }

        public static IPAddressRange Parse(string ipRangeString)
        {
            if (ipRangeString == null) throw new ArgumentNullException(nameof(ipRangeString));
            var s = ipRangeString.Trim();

            var slash = s.Split('/');
            if (slash.Length == 2)
            {
                var baseAddress = ParseAddress(slash[0]);
                var mask = slash[1].Trim();
                if (Regex.IsMatch(mask, @"^\d{1,3}$")) return new IPAddressRange(baseAddress, int.Parse(mask));
                var maskAddress = ParseAddress(mask);
                if (maskAddress.AddressFamily != baseAddress.AddressFamily) throw new FormatException("Mask and address families differ: " + s);
                return new IPAddressRange(baseAddress, SubnetMaskLength(maskAddress));
            }

            var dash = s.Split('-', '\u2013');
            if (dash.Length == 2)
            {
                var begin = ParseAddress(dash[0]);
                var endText = dash[1].Trim();
                // "192.168.0.10-20" shorthand: the end replaces the last octet of the begin address
                if (begin.AddressFamily == AddressFamily.InterNetwork && Regex.IsMatch(endText, @"^\d{1,3}$"))
                {
                    var bytes = begin.GetAddressBytes();
                    int last = int.Parse(endText);
                    if (last > 255) throw new FormatException("Invalid range end: " + s);
                    bytes[3] = (byte)last;
                    return new IPAddressRange(begin, new IPAddress(bytes));
                }
                return new IPAddressRange(begin, ParseAddress(endText));
            }

            if (slash.Length == 1 && dash.Length == 1) return new IPAddressRange(ParseAddress(s));
            throw new FormatException("Unknown IP range string: " + s);
        }

        public static bool TryParse(string ipRangeString, out IPAddressRange ipRange)
        {
            try
            {
                ipRange = Parse(ipRangeString);
                return true;
            }
            catch (Exception e) when (e is FormatException || e is ArgumentException)
            {
                ipRange = null;
                return false;
            }
        }

        /// <summary>Length in bits of a contiguous subnet mask such as 255.255.255.0 (24).</summary>
        public static int SubnetMaskLength(IPAddress subnetMask)
        {
            if (subnetMask == null) throw new ArgumentNullException(nameof(subnetMask));
            int length = 0;
            bool ended = false;
            foreach (var b in subnetMask.GetAddressBytes())
                for (int bit = 7; bit >= 0; bit--)
                {
                    bool set = (b & (1 << bit)) != 0;
                    if (set && ended) throw new ArgumentException("Not a valid subnet mask: " + subnetMask);
                    if (set) length++; else ended = true;
                }
            return length;
        }

        public bool Contains(IPAddress ipaddress)
        {
            if (ipaddress == null) return false;
            if (ipaddress.AddressFamily != Begin.AddressFamily && ipaddress.IsIPv4MappedToIPv6) ipaddress = ipaddress.MapToIPv4();
            if (ipaddress.AddressFamily != Begin.AddressFamily) return false;
            var n = ToNumber(ipaddress);
            return ToNumber(Begin) <= n && n <= ToNumber(End);
        }

        public bool Contains(IPAddressRange range)
            => range != null && range.Begin.AddressFamily == Begin.AddressFamily && Contains(range.Begin) && Contains(range.End);

        public IEnumerator<IPAddress> GetEnumerator()
        {
            var family = Begin.AddressFamily;
            var end = ToNumber(End);
            for (var n = ToNumber(Begin); n <= end; n++) yield return FromNumber(n, family);
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public override string ToString() => Begin.Equals(End) ? Begin.ToString() : $"{Begin}-{End}";

        public bool Equals(IPAddressRange other) => other != null && Begin.Equals(other.Begin) && End.Equals(other.End);
        public override bool Equals(object obj) => Equals(obj as IPAddressRange);
        public override int GetHashCode() => unchecked(Begin.GetHashCode() * 397 ^ End.GetHashCode());

        // Strict address parsing: IPv4 needs all four octets (IPAddress.Parse would take "10" as 0.0.0.10)
        private static IPAddress ParseAddress(string text)
        {
            text = text.Trim();
            if (text.Contains(':') ? IPAddress.TryParse(text, out var v6) && v6.AddressFamily == AddressFamily.InterNetworkV6
                                   : Regex.IsMatch(text, @"^\d{1,3}(\.\d{1,3}){3}$") && IPAddress.TryParse(text, out v6))
                return v6;
            throw new FormatException("Not an IP address: " + text);
        }

        private static int BitCount(IPAddress address) => address.AddressFamily == AddressFamily.InterNetworkV6 ? 128 : 32;

        private static BigInteger ToNumber(IPAddress address)
        {
            var bytes = address.GetAddressBytes();
            // big-endian address bytes to an unsigned little-endian BigInteger
            return new BigInteger(bytes.Reverse().Concat(new byte[] { 0 }).ToArray());
        }

        private static IPAddress FromNumber(BigInteger value, AddressFamily family)
        {
            int size = family == AddressFamily.InterNetworkV6 ? 16 : 4;
            var little = value.ToByteArray();
            var bytes = new byte[size];
            for (int i = 0; i < size && i < little.Length; i++) bytes[size - 1 - i] = little[i];
            return new IPAddress(bytes);
        }
    }
}

/*
 * Provides extension helpers for IP subnet tests, local-address detection, string cleanup,
 * dictionary building and generic string parsing. The subnet logic masks both addresses byte by
 * byte and compares the results. IsLocalAddress runs that test against each unicast address on
 * adapters that are up and not loopback.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using DataConversion;

namespace IXMEBEX.Fallback.PELRARIO.Common.Helpers
{
    public static class HelperExtensions
    {
        // The bulk read as the legacy collection library calls it; the client walks the sub-tree with PDUs of its own choosing.
        public static ScanData.MibResults GetBulk(this Models.ILegacySnmp snmp, string rootOid, int maxRepetitions, bool forceBulkPdu) => snmp.GetBulk(rootOid);

        internal static IPAddress GetNetworkAddress(this IPAddress address, IPAddress subnetMask)
        {
            var ipAddressBytes = address.GetAddressBytes();
            var subnetMaskBytes = subnetMask.GetAddressBytes();

            if (ipAddressBytes.Length != subnetMaskBytes.Length)
                return null;

            var networkAddress = new byte[ipAddressBytes.Length];
            for (var i = 0; i < networkAddress.Length; i++)
            {
                networkAddress[i] = (byte)(ipAddressBytes[i] & subnetMaskBytes[i]);
            }

            return new IPAddress(networkAddress);
        }
        public static bool IsLocalAddress(this IPAddress ipAddress)
        {
            // The address counts as local when it masks to the same network as any adapter's
            // unicast address under that address's IPv4 mask.
            return GetUnicastInfo().Any(unicastIpInfo => ipAddress.IsOnSubnet(unicastIpInfo.Address, unicastIpInfo.IPv4Mask));
        }
        /// <summary>
        /// The enumeration is lazy, so adapters are read again each time it is iterated. A null
        /// description means no filtering by description.
        /// </summary>
        private static IEnumerable<UnicastIPAddressInformation> GetUnicastInfo(string nicDescription = null)
        {
            foreach (var adapter in NetworkInterface.GetAllNetworkInterfaces())
            {
                if (nicDescription != null && nicDescription != adapter.Description)
                    continue;
                if (adapter.NetworkInterfaceType == NetworkInterfaceType.Loopback)
                    continue;
                if (adapter.OperationalStatus != OperationalStatus.Up)
                    continue;
                var properties = adapter.GetIPProperties();
                foreach (var unicast in properties.UnicastAddresses)
                    yield return unicast;
            }
        }
        public static bool IsNullOrWhiteSpace(this string testString)
        {
            // Treats null the same as empty, so a null string returns true rather than throwing.
            return (testString ?? "").Trim().Length == 0;
        }
        internal static bool IsOnSubnet(this IPAddress address, IPAddress hostIp, IPAddress hostSubnet)
        {
            if (address == null || hostIp == null || hostSubnet == null)
            {
                return false;
            }

            // Both addresses are masked with the same mask. A null network, caused by mismatched
            // lengths, makes the result false.
            var network = GetNetworkAddress(address, hostSubnet);
            var hostNetwork = GetNetworkAddress(hostIp, hostSubnet);
            return network != null && network.Equals(hostNetwork);
        }
        /// <summary>
        /// Removes control characters and hyphens, then trims the ends; e.g. "AB-12\t " becomes
        /// "AB12".
        /// </summary>
        public static string StripInvalidCharacters(this string dirtyString)
        {
            if (dirtyString.IsNullOrWhiteSpace())
            {
                return string.Empty;
            }

            var cleanedString = string.Empty;

            int n = dirtyString.Length;
            for (int ix = 0; ix < n; ++ix)
            {
                char ch = dirtyString[ix];
                if (!char.IsControl(ch) && ch != '-')
                {
                    cleanedString += ch.ToString();
                }
            }

            return cleanedString.Trim();
        }
        public static SerializableDictionary<TKey, TValue> ToSerializableDictionary<TKey, TValue, T>(
          this IEnumerable<T> enumerable, Func<T, KeyValuePair<TKey, TValue>> func)
        {
            var dictionary = new SerializableDictionary<TKey, TValue>();

            // Items are added in enumeration order, with func producing each key and value pair.
            foreach (var item in enumerable)
            {
                var keyValue = func(item);
                dictionary.Add(keyValue.Key, keyValue.Value);
            }

            return dictionary;
        }
        /// <summary>
        /// Returns false with output set to default(T) when the conversion throws; e.g. "abc"
        /// parsed as int gives false and 0.
        /// </summary>
        internal static bool TryParse<T>(this string input, out T output)
        {
            output = default(T);
            try
            {
                var converter = TypeDescriptor.GetConverter(typeof(T));
                output = (T)(converter.ConvertFromString(input));

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}

/*
 * Builds and parses web addresses: it appends relative paths to a base address and turns typed
 * text into an http or https Uri. Text without a scheme gets http added, a bare IPv6 address is
 * wrapped by UriBuilder, and any other scheme throws.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;

namespace IXMEBEX.Edge.Common
{
    public static class UriExtensions
    {
        /// <summary>
        /// Relative Uri can be complete, and it will just return the relative,
        /// or missing the first / to work correctly
        /// </summary>
        public static Uri AppendRelative(this Uri baseUri, string relativeUri)
        {
            if (baseUri == null) return null;

            // Resolution follows Uri rules: a leading slash replaces the base path, and an
            // absolute address replaces the base entirely.
            return string.IsNullOrWhiteSpace(relativeUri) ? baseUri : new Uri(baseUri, relativeUri);
        }

        public static Uri AppendPfeConfigUrl(this Uri uri, string edgeId)
        {
            // Because of the leading slash, any path on uri is dropped; only its scheme, host and
            // port carry over.
            return AppendRelative(uri, $"/app/#!/dcas/{edgeId}/config");
        }

        public static Uri ParseAsHttpUri(this string input)
        {
            var match = Regex.Match(input, @"^(?:(?<allowed>https?)|(?<disallowed>[a-z\.]+))://", RegexOptions.IgnoreCase);
            if (!match.Success)
            {
                if (IPAddress.TryParse(input, out var ipAddress) && ipAddress.AddressFamily == AddressFamily.InterNetworkV6)
                {
                    var split = input.Split(':');
                    // For bracketed text such as [fe80::1]:8080, the piece after the last colon
                    // becomes the port; otherwise UriBuilder's default http port applies.
                    if (input.StartsWith("[") && input.Contains("]") && TryGetPort(split[split.Length - 1], out var port))
                    {
                        return new UriBuilder("http", ipAddress.ToString(), port).Uri;
                    }

                    return new UriBuilder("http", ipAddress.ToString()).Uri;
                }

                input = $"http://{input}";
            }
            else if (match.Groups["disallowed"].Success)
            {
                throw new ArgumentOutOfRangeException($"Invalid URI scheme '{match.Groups["disallowed"].Value}'");
            }

            return new UriBuilder(input).Uri;
        }

        private static bool TryGetPort(string input, out int port)
        {
            // Accepts 1 through 65534; non-numeric text or any other number yields false.
            return int.TryParse(input, out port) && port > 0 && port < 65535;
        }
    }
}

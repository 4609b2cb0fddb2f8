/*
 * Turns an HttpWebResponse into a LoadUrlResponseHeader, decides whether a response redirects, and
 * rewrites request headers in place. Response headers are copied into a dictionary. On the way,
 * Location and Refresh values have any absolute prefix naming the local target's host and port
 * stripped, so the redirect becomes relative. Request headers go the other way: the public
 * authority at the start of Origin and Referer is swapped for the target's authority. The Cookie
 * header is rebuilt without two specific cookies.
 */
using RemoteDeviceAdmin.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Text.RegularExpressions;

namespace RemoteDeviceAdmin.Client
{
    public static class HttpExtensions
    {
        /// <summary>
        /// Only 2xx counts as success, so 204 passes while 304 and 404 fail.
        /// </summary>
        public static bool IsSuccessStatusCode(this HttpWebResponse httpResponse)
        {
            var code = (int)httpResponse.StatusCode;
            return code >= 200 && code <= 299;
        }

        public static LoadUrlResponseHeader ToLoadUrlResponseHeader(this HttpWebResponse httpResponse, string requestId, Uri localTarget)
        {
            return GetLoadUrlResponseHeader(httpResponse.StatusCode, httpResponse.Headers, requestId, localTarget, httpResponse.StatusDescription);
        }

        /// <summary>
        /// Complete is always false here. With no description, ReasonPhrase falls back to the enum
        /// name, so 404 gives "NotFound".
        /// </summary>
        internal static LoadUrlResponseHeader GetLoadUrlResponseHeader(HttpStatusCode statusCode, WebHeaderCollection headers, string requestId, Uri localTarget, string statusDescription = null)
        {
            return new LoadUrlResponseHeader
            {
                RequestId = requestId,
                Complete = false,
                StatusCode = statusCode,
                ReasonPhrase = statusDescription ?? statusCode.ToString(),
                Headers = headers.ToDictionary(localTarget),
            };
        }

        /// <summary>
        /// A header whose values are all blank after filtering is left out rather than stored as an
        /// empty array.
        /// </summary>
        private static Dictionary<string, string[]> ToDictionary(this WebHeaderCollection headers, Uri localTarget)
        {
            var dictionary = new Dictionary<string, string[]>();
            foreach(var key in headers.AllKeys)
            {
                string[] values = headers.GetValues(key).FixResponseHeaders(key, localTarget).ToArray();
                if (values.Length > 0)
                {
                    dictionary.Add(key, values);
                }
            }
            return dictionary;
        }

        private static IEnumerable<string> FixResponseHeaders(this IEnumerable<string> values, string name, Uri localTarget)
        {
            foreach(var value in values.Where(x => !string.IsNullOrWhiteSpace(x)))
            {
                switch (name.ToLowerInvariant())
                {
                    case "location":
                        yield return Regex.Replace(value, string.Format("^(https?:)?//{0}(:{1})?", localTarget.Host, localTarget.Port), "");
                        break;

                    case "refresh":
                        yield return Regex.Replace(value, string.Format(@"(;\s*url\s*=\s*)(https?:)?//{0}(:{1})?", localTarget.Host, localTarget.Port), "$1", RegexOptions.IgnoreCase);
                        break;

                    default:
                        yield return value;
                        break;
                }
            }
        }

        public static bool IsLocationRedirect(this HttpWebResponse response, out Uri location)
        {
            return IsLocationRedirect(response.StatusCode, response.Headers, out location);
        }

        internal static bool IsLocationRedirect(HttpStatusCode statusCode, WebHeaderCollection headers, out Uri location)
        {
            // Location is used only for codes 301 to 399, so 300 skips straight to the Refresh
            // check. A failed TryCreate there is caught by the reset to null at the end.
            if ((int)statusCode >= 301 && (int)statusCode < 400 && Uri.TryCreate(headers[HttpResponseHeader.Location], UriKind.RelativeOrAbsolute, out location))
            {
                return true;
            }

            var refresh = headers["refresh"];
            if (!string.IsNullOrWhiteSpace(refresh))
            {
                // The "url=" prefix is optional, so "5;URL=/home" and "0; /home" both yield
                // "/home".
                var match = Regex.Match(refresh, @"^\s*\d+\s*;\s*(url\s*=\s*)?(?<url>.*)", RegexOptions.IgnoreCase);
                if (match.Success && Uri.TryCreate(match.Groups["url"].Value, UriKind.RelativeOrAbsolute, out location))
                {
                    return true;
                }
            }

            location = null;
            return false;
        }

        internal static void FixRequestHeaders(this IDictionary<string, string[]> headers, Uri publicUrl, Uri targetUrl)
        {
            // Keys are copied to a list first because the cookie branch replaces or removes
            // entries, which would break enumeration of the live key collection.
            foreach (var name in headers.Keys.ToList())
            {
                switch (name.ToLowerInvariant())
                {
                    case "origin":
                    case "referer":
                        // Only a match at the very start is replaced. The optional slash is
                        // carried over through $1.
                        RegexReplaceAll(headers[name], "^" + Regex.Escape(publicUrl.GetLeftPart(UriPartial.Authority)) + "(/)?", targetUrl.GetLeftPart(UriPartial.Authority) + "$1");
                        break;

                    case "cookie":
                        // Each Cookie value is split into name=value pairs, and _RDA_ST and
                        // _PFC_SRV are dropped. The remaining pairs from all values are joined
                        // into one value, so "a=1; _RDA_ST=x" becomes "a=1".
                        var value = headers[name]
                            .Select(headerValue => new
                            {
                                headerValue,
                                matches = Regex.Matches(headerValue, @"(?<key>[^\s;]+)=(?<value>[^\s;]*)")
                            })
                            .SelectMany(e => e.matches.Cast<Match>(), (e, match) => new { e, match })
                            .Where(e => e.match.Groups["key"].Value != "_RDA_ST" && e.match.Groups["key"].Value != "_PFC_SRV")
                            .Select(e => e.match.Value)
                            .ToArray();
                        if (value.Length > 0)
                        {
                            headers[name] = new[] { string.Join("; ", value) };
                        }
                        else
                        {
                            headers.Remove(name);
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Writes back into the same array, so the dictionary entry changes without being
        /// reassigned.
        /// </summary>
        private static void RegexReplaceAll(string[] input, string pattern, string replacement)
        {
            for(int i = 0; i < input.Length; i++)
            {
                input[i] = Regex.Replace(input[i], pattern, replacement);
            }
        }
    }
}

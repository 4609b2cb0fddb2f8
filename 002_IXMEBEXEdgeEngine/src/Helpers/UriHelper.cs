/*
 * Compares URLs by scheme, host, port and path, ignoring trailing slashes, query, fragment and
 * user info. Any parse or comparison failure returns false instead of throwing.
 */
using System;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class UriHelper
    {
        public static bool AreEqual(Uri uri, Uri uri2)
        {
            try
            {
                return 
                    uri?.Scheme == uri2?.Scheme &&
                    uri?.Host == uri2?.Host &&
                    uri?.AbsolutePath?.TrimEnd('/') == uri2?.AbsolutePath?.TrimEnd('/') &&
                    uri?.Port == uri2?.Port;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool AreEqual(string url, string url2)
        {
            try
            {
                // Relative, malformed or null strings make the Uri constructor throw, which
                // returns false.
                return AreEqual(new Uri(url), new Uri(url2));
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool AreEqual(Uri uri, string url)
        {
            try
            {
                return AreEqual(uri, new Uri(url));
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}

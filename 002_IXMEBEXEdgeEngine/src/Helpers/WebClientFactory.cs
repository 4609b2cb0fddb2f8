/*
 * Builds the web proxy that outgoing HTTP clients use. It prefers a configured proxy server with
 * optional credentials, and otherwise falls back to the system's default proxy. CreateHttpClient
 * passes the chosen proxy and a global cancellation token to HttpClientWrapper.
 */
using System;
using System.Net;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Configuration;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class WebClientFactory
    {
        private static readonly Logger Log = LogManager.GetLogger("Proxy");

        /// <summary>
        /// Sample address used only to check whether the default proxy would be applied, which
        /// decides whether to log its use.
        /// </summary>
        private static readonly Uri TestProxyUri = new Uri("http://proxy-check.example");

        public static IWebProxy CreateProxy(IIxmebexConfig ixmebexConfig)
        {
            if (!string.IsNullOrWhiteSpace(ixmebexConfig.ProxyServer))
            {
                var proxyUrl = ixmebexConfig.ProxyServer;

                if (!proxyUrl.Contains("://"))
                {
                    proxyUrl = "http://" + proxyUrl;
                }

                if (Uri.TryCreate(proxyUrl, UriKind.RelativeOrAbsolute, out var proxyUri))
                {
                    var proxy = new WebProxy(proxyUri);

                    var credentials = GetCredentials(ixmebexConfig);

                    // Without usable explicit credentials, the proxy is given the process's
                    // default credentials.
                    if (credentials != null)
                    {
                        proxy.Credentials = credentials;

                        // The log names the user and domain, but not the password.
                        Log.Info($"Using specified proxy ({proxyUrl}) and credentials (user={ixmebexConfig.ProxyUser }" + ixmebexConfig.ProxyUserDomain.IfNotNullOrWhitespace(x => "@" + x) + ")");
                    }
                    else
                    {
                        proxy.UseDefaultCredentials = true;

                        Log.Info($"Using specified proxy ({proxyUrl}) and default credentials");
                    }

                    return proxy;
                }

                // An unparsable configured value falls through to the default proxy below.
                Log.Warn($"Unable to parse given proxy server URI. {proxyUrl}, using default proxy.");
            }

            var autodetectedProxy = WebRequest.DefaultWebProxy;

            // Only logs when the default proxy would actually handle the sample address, meaning
            // one is really in use.
            if (!autodetectedProxy.IsBypassed(TestProxyUri))
            {
                Log.Info("Using auto-detected proxy server");
            }

            return autodetectedProxy;
        }

        public static HttpClientWrapper CreateHttpClient(System.Threading.CancellationToken globalCancellationToken, IWebProxy proxy)
        {
            return new HttpClientWrapper(globalCancellationToken, proxy);
        }

        public static HttpClientWrapper CreateHttpClient(System.Threading.CancellationToken globalCancellationToken, IIxmebexConfig ixmebexConfig)
        {
            return CreateHttpClient(globalCancellationToken, CreateProxy(ixmebexConfig));
        }

        /// <summary>
        /// Returns credentials only when both user and password are non-blank, with the domain
        /// added if set. If just one of the two is set, both are ignored with a warning and null is
        /// returned.
        /// </summary>
        private static ICredentials GetCredentials(IIxmebexConfig ixmebexConfig)
        {
            if (!string.IsNullOrWhiteSpace(ixmebexConfig.ProxyUser) && string.IsNullOrWhiteSpace(ixmebexConfig.ProxyUserPassword))
            {
                Log.Warn("ProxyUser is set, but ProxyUserPassword is blank: This is not valid, so both settings are ignored.");
            }

            if (string.IsNullOrWhiteSpace(ixmebexConfig.ProxyUser) && !string.IsNullOrWhiteSpace(ixmebexConfig.ProxyUserPassword))
            {
                Log.Warn("ProxyUserPassword is set, but ProxyUser is blank: This is not valid, so both settings are ignored.");
            }

            if (!string.IsNullOrWhiteSpace(ixmebexConfig.ProxyUser) && !string.IsNullOrWhiteSpace(ixmebexConfig.ProxyUserPassword))
            {
                if (!string.IsNullOrWhiteSpace(ixmebexConfig.ProxyUserDomain))
                {
                    return new NetworkCredential(ixmebexConfig.ProxyUser, ixmebexConfig.ProxyUserPassword, ixmebexConfig.ProxyUserDomain);
                }

                return new NetworkCredential(ixmebexConfig.ProxyUser, ixmebexConfig.ProxyUserPassword);
            }

            return null;
        }
    }
}

using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Configuration;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers.Dns
{
    /// <summary>
    /// Host name lookups through the system's resolver, within the configured DNS timeout.
    /// </summary>
    public class LocalDnsClient
    {
        public LocalDnsClient(IIxmebexConfig config)
        {
            Config = config;
        }

        protected IIxmebexConfig Config { get; }

        /// <summary>The host's first IPv4 address (else its first address), or null when it cannot be resolved in time.</summary>
        public async Task<IPAddress> ResolveHostName(ILogger logger, string hostName)
        {
            var timeout = (Config.DnsTimeout ?? DefaultIxmebexConfig.DnsTimeout).Milliseconds();
            try
            {
                var lookup = System.Net.Dns.GetHostAddressesAsync(hostName);
                if (await Task.WhenAny(lookup, Task.Delay(timeout)).ConfigureAwait(false) != lookup)
                {
                    logger.Warn($"DNS lookup of {hostName} timed out after {timeout}");
                    return null;
                }

                var addresses = await lookup.ConfigureAwait(false);
                return addresses.FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork) ?? addresses.FirstOrDefault();
            }
            catch (Exception ex)
            {
                logger.Debug($"DNS lookup of {hostName} failed: {ex.Message}");
                return null;
            }
        }
    }
}

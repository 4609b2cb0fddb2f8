/*
 * Resolves one hostname through a caller-supplied lookup function and keeps the answer in
 * IPAddress until a TimeoutTimer built from DnsCacheTime reports it has expired. ResolveIp starts
 * a new timer and lookup only when no timer is running, and RefreshIp drops the timer first to
 * force a new lookup.
 */
using System;
using System.Net;
using System.Threading.Tasks;
using NLog;

namespace IXMEBEX.Edge.Common.Helpers
{
    /// <summary>
    /// Simple DNS resolver that caches the IP for a given time
    /// </summary>
    public class CachedHostnameResolver
    {
        public string Hostname { get; set; }

        public Func<string, Task<IPAddress>> DnsResolver { get; set; }

        public TimeSpan DnsCacheTime { get; set; }

        /// <summary>
        /// Last lookup result: a lookup that throws keeps the earlier value, but a lookup that
        /// returns null overwrites it with null.
        /// </summary>
        public IPAddress IPAddress { get; set; }

        private TimeoutTimer _timer;

        public CachedHostnameResolver(string hostname, Func<string, Task<IPAddress>> dnsResolver, TimeSpan dnsCacheTime)
        {
            Hostname = hostname;
            DnsResolver = dnsResolver;
            DnsCacheTime = dnsCacheTime;
        }

        public async Task<IPAddress> ResolveIp()
        {
            if (_timer != null && _timer.Expired)
            {
                _timer.Dispose();
                _timer = null;
            }

            if (_timer == null)
            {
                // The timer starts before the lookup, so a failed or null lookup is also cached,
                // and callers get the previous IPAddress until DnsCacheTime elapses.
                _timer = new TimeoutTimer(DnsCacheTime);
                
                try
                {
                    IPAddress = await DnsResolver(Hostname);
                    
                    string message = IPAddress == null ? $"{Hostname} returns null" : $"{Hostname} is now resolved to {IPAddress}";
                    
                    LogManager.GetCurrentClassLogger().Debug(message);
                }
                catch (Exception exception)
                {
                    LogManager.GetCurrentClassLogger().Warn(new ApplicationException($"Error during DNS resolution for {Hostname}", exception));
                }
            }
            
            return IPAddress;
        }

        public async Task RefreshIp()
        {
            _timer?.Dispose();
            _timer = null;

            await ResolveIp();
        }
    }
}

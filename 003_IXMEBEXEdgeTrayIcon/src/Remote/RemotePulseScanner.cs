/*
 * Finds service instances on the local networks by turning each active, non-loopback interface
 * address into its subnet range. Every address in those ranges is then probed over HTTP for host
 * information. A probe counts as a hit only when the reply carries a non-blank base version. Hits
 * are reported through a callback as they arrive, and a semaphore caps how many probes are in
 * flight.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.TrayIcon.WebClient;
using NetTools;

namespace IXMEBEX.Edge.TrayIcon.Remote
{
    public class RemotePulseScanner {
        public static IEnumerable<IPAddressRange> GetLocalRanges() {

            return from i
                       in NetworkInterface.GetAllNetworkInterfaces()
                   from a
                       in i.GetIPProperties().UnicastAddresses
                   where i.OperationalStatus == OperationalStatus.Up
                         && i.NetworkInterfaceType != NetworkInterfaceType.Loopback && !IsLinkLayerAddress(a)
                   select new IPAddressRange(a.Address, a.PrefixLength);
        }

        private static bool IsLinkLayerAddress(UnicastIPAddressInformation unicastIpAddressInformation) {
            // Some versions are not implemented
            // (may throw PlatformNotSupportedException in mono, or .NotImplementedException on .NET Core)
            try {
                return unicastIpAddressInformation.SuffixOrigin == SuffixOrigin.LinkLayerAddress;
            }
            catch (Exception ex) when (ex is NotImplementedException || ex is PlatformNotSupportedException) {
                // When the runtime cannot report the suffix origin, the address is treated as not
                // link-layer and is kept.
                return false;
            }
        }

        public class DiscoveredRemote {
            public Uri Uri { get; set; }
            public string Hostname { get; set; }
            public string Version { get; set; }
        }

        /// <summary>
        /// Resolves to null rather than faulting when the request fails, is cancelled, or the reply
        /// lacks a non-blank base version.
        /// </summary>
        public static Task<DiscoveredRemote> DiscoverPulseInstanceAsync(IPAddress address, int port = 31816) {
            var client = new EdgeWebClient(new Uri($"http://{address}:{port}"));
            return client.GetHostinfo()
                .ContinueWith(r => {
                    if (r.IsCompleted && !r.IsFaulted && !r.IsCanceled) {
                        var hostInfoWrapper = r.Result;
                        var hostinfo = hostInfoWrapper?.HostInfo;
                        if (!string.IsNullOrWhiteSpace(hostinfo?.IXMEBEXBaseVersion)) {
                            return new DiscoveredRemote {
                                Uri = client.Uri,
                                Hostname = hostinfo.Environment?.Hostname,
                                Version = hostinfo.IXMEBEXBaseVersion
                            };
                        }
                    }
                    return null;
                });
        }

        /// <summary>
        /// Before each probe starts, the loop waits for a free semaphore slot; each probe's
        /// continuation releases its slot, so at most maxConcurrent probes run at once. Cancelling
        /// the token stops further probes from starting.
        /// </summary>
        public static async Task DiscoverPulseInstancesAsync(IEnumerable<IPAddress> addressRange, CancellationToken cancellation,
                                                          Action<DiscoveredRemote> foundInstanceAction, int port = 31816,
                                                          int maxConcurrent = 200) {
            var semaphore = new SemaphoreSlim(maxConcurrent, maxConcurrent);
            var tasks = new List<Task>();
            foreach (var address in addressRange) {
                await semaphore.WaitAsync(cancellation);
                tasks.Add(
                 DiscoverPulseInstanceAsync(address, port)
                     .ContinueWith(
                      (Task<DiscoveredRemote> r) => {
                          semaphore.Release();
                          if (r.IsCompleted && !r.IsFaulted && r.Result != null) {
                              foundInstanceAction?.Invoke(r.Result);
                          }
                      }, cancellation)
                );
            }
            // Completes once the continuation of every started probe has finished.
            await Task.WhenAll(tasks);
        }
    }
}

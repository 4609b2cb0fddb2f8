/*
 * Holds a set of IP sources (single addresses, address ranges and hostnames resolved through
 * CachedHostnameResolver) and answers membership, counting and enumeration across all three. Text
 * goes through ParseItem, which tries, in order, a plain address, an IPAddressRange and
 * FallbackRangeParser, and treats any other non-blank text as a hostname. Parse builds a new
 * collection from ParseInternal's output, while Sync parses the same way and hands each list to
 * its UpdatableCollection together with the add and remove callbacks. Enumeration first waits on
 * the hostname lookups. It then yields the addresses, then the range members not already listed,
 * then the hostnames whose IP is not already covered.
 */
using NetTools;
using NLog;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class IpRangeCollection : IEnumerable<IPAddress>
    {
        /// <summary>
        /// Passed only to the range Sync, so ranges are matched by this comparer there.
        /// </summary>
        protected IPAddressRangeComparer AddressRangeComparer = new IPAddressRangeComparer();

        private UpdatableCollection<IPAddress> _ipAddresses { get; }

        private UpdatableCollection<IPAddressRange> _ipRanges { get; }

        private UpdatableCollection<CachedHostnameResolver> _hostnames { get; }

        /// <summary>
        /// Ranges come first, then addresses, then hostnames as they were written, and no hostname
        /// is resolved.
        /// </summary>
        public IEnumerable<string> SourceItems
        {
            get
            {
                foreach (var range in _ipRanges) yield return range.ToString();
                foreach (var address in _ipAddresses) yield return address.ToString();
                foreach (var host in _hostnames) yield return host.Hostname;
            }
        }

        /// <summary>
        /// The Select projection returns a live view that cannot be cast back to the underlying
        /// collection.
        /// </summary>
        public IEnumerable<IPAddress> SourceAddresses => _ipAddresses.Select(x => x);

        public IEnumerable<IPAddressRange> SourceRanges => _ipRanges.Select(x => x);

        public IEnumerable<string> SourceHostnames => _hostnames.Select(x => x.Hostname);

        public TimeSpan DnsCacheTime { get; }

        protected Func<string, Task<IPAddress>> DnsResolver { get; }

        /// <summary>
        /// Null inputs become empty collections; hostnames start empty, DnsResolver stays null and
        /// DnsCacheTime stays zero unless a five-argument constructor is used.
        /// </summary>
        public IpRangeCollection(IEnumerable<IPAddress> addresses, IEnumerable<IPAddressRange> ranges)
        {
            _ipAddresses = addresses == null ? new UpdatableCollection<IPAddress>() : new UpdatableCollection<IPAddress>(addresses);
            _ipRanges = ranges == null ? new UpdatableCollection<IPAddressRange>() : new UpdatableCollection<IPAddressRange>(ranges);
            _hostnames = new UpdatableCollection<CachedHostnameResolver>();
        }

        public IpRangeCollection(IEnumerable<IPAddress> addresses) : this(addresses, null)
        {
        }

        public IpRangeCollection(IEnumerable<IPAddressRange> ranges) : this(null, ranges)
        {
        }

        public IpRangeCollection() : this(null, null)
        {
        }

        /// <summary>
        /// Each hostname gets its own resolver that shares the lookup function and cache time;
        /// hostnames must not be null, because Select throws on it.
        /// </summary>
        public IpRangeCollection(IEnumerable<IPAddress> addresses, IEnumerable<IPAddressRange> ranges, IEnumerable<string> hostnames, Func<string, Task<IPAddress>> dnsResolver, TimeSpan dnsCacheTime)
            : this(addresses, ranges, hostnames.Select(x => new CachedHostnameResolver(x, dnsResolver, dnsCacheTime)), dnsResolver, dnsCacheTime)
        {
        }

        /// <summary>
        /// Chains to the two-argument constructor first, then replaces the empty hostname
        /// collection it created.
        /// </summary>
        protected IpRangeCollection(IEnumerable<IPAddress> addresses, IEnumerable<IPAddressRange> ranges, IEnumerable<CachedHostnameResolver> hostnames, Func<string, Task<IPAddress>> dnsResolver, TimeSpan dnsCacheTime)
            : this(addresses, ranges)
        {
            _hostnames = hostnames == null ? new UpdatableCollection<CachedHostnameResolver>() : new UpdatableCollection<CachedHostnameResolver>(hostnames);
            DnsResolver = dnsResolver;
            DnsCacheTime = dnsCacheTime;
        }

        private class ParsedList
        {
            public List<IPAddress> Addresses = new List<IPAddress>();
            public List<IPAddressRange> Ranges = new List<IPAddressRange>();
            public List<CachedHostnameResolver> Hostnames = new List<CachedHostnameResolver>();
        }

        public static IpRangeCollection Parse(IEnumerable<string> list, Func<string, Task<IPAddress>> dnsResolver, TimeSpan dnsCacheTime)
        {
            var parsedList = ParseInternal(list, dnsResolver, dnsCacheTime);
            
            return new IpRangeCollection(parsedList.Addresses, parsedList.Ranges, parsedList.Hostnames, dnsResolver, dnsCacheTime);
        }

        public static IpRangeCollection Parse(string list, Func<string, Task<IPAddress>> dnsResolver, TimeSpan dnsCacheTime)
            => Parse(Regex.Split(list, @"(?<![\-–]\s*)[,; \r\n]+(?!\s*[\-–])"), dnsResolver, dnsCacheTime);

        /// <summary>
        /// With no resolver, every hostname resolves to null, so hostnames are kept only as text
        /// and never match in Contains.
        /// </summary>
        public static IpRangeCollection Parse(string list)
            => Parse(list, _ => Task.FromResult<IPAddress>(null), TimeSpan.Zero);

        public void Sync(IEnumerable<string> list, Action<IPAddress> addedIp = null, Action<IPAddress> removedIp = null,
                         Action<IPAddressRange> addedRange = null, Action<IPAddressRange> removedRange = null,
                         Action<CachedHostnameResolver> addedHostname = null, Action<CachedHostnameResolver> removedHostname = null)
        {
            // Uses this instance's resolver and cache time, so hostnames added by Sync get the
            // same settings as the ones given at construction.
            var parsedList = ParseInternal(list, DnsResolver, DnsCacheTime);
            
            _ipAddresses.Sync(parsedList.Addresses, addedIp, removedIp);
            
            _ipRanges.Sync(parsedList.Ranges, AddressRangeComparer, addedRange, removedRange);
            
            _hostnames.Sync(parsedList.Hostnames, addedHostname, removedHostname);
        }

        private static ParsedList ParseInternal(IEnumerable<string> list, Func<string, Task<IPAddress>> dnsResolver, TimeSpan dnsCacheTime)
        {
            ParsedList result = new ParsedList();
            
            // Ranges are gathered apart so they can be merged by Consolidate after the loop, while
            // addresses and hostnames are deduplicated as they arrive (hostnames by exact,
            // case-sensitive text).
            var ranges = new List<IPAddressRange>();
            
            foreach (string value in list)
            {
                ParseItem(value, ip =>
                        {
                            if (!result.Addresses.Contains(ip)) result.Addresses.Add(ip);
                        }, range =>
                        {
                            ranges.Add(range);
                        }, hostname =>
                        {
                            if (result.Hostnames.All(x => x.Hostname != hostname)) result.Hostnames.Add(new CachedHostnameResolver(hostname, dnsResolver, dnsCacheTime));
                        });
            }
            
            // Addresses that fall inside a range stay in Addresses; RangeCount and ResolveIPs make
            // up for that overlap.
            result.Ranges = IPAddressRangeExtensions.Consolidate(ranges).ToList();

            return result;
        }

        public void AddAddress(IPAddress address) => _ipAddresses.Add(address);

        public void AddRange(IPAddressRange range) => _ipRanges.Add(range);

        public void AddHostname(string hostname) => _hostnames.Add(new CachedHostnameResolver(hostname, DnsResolver, DnsCacheTime));

        /// <summary>
        /// Unlike Parse, this neither deduplicates nor consolidates, and one string can add several
        /// ranges through the fallback parser.
        /// </summary>
        public void Add(string value) => ParseItem(value, AddAddress, AddRange, AddHostname);

        private static void ParseItem(string value, Action<IPAddress> addIp, Action<IPAddressRange> addRange, Action<string> addHostname)
        {
            if (IPAddress.TryParse(value, out IPAddress ipAddress))
            {
                addIp(ipAddress);
            }
            else if (IPAddressRange.TryParse(value, out IPAddressRange ipAddressRange))
            {
                addRange(ipAddressRange);
            }
            else if (FallbackRangeParserTryParse(value, out List<IPAddressRange> netranges))
            {
                netranges.ToList().ForEach(x => addRange(x));
            }
            else if (!string.IsNullOrWhiteSpace(value))
            {
                addHostname(value);
            }
        }

        /// <summary>
        /// Any exception from the fallback parser, or a null or empty result, gives false, which
        /// lets ParseItem fall through to the hostname branch.
        /// </summary>
        private static bool FallbackRangeParserTryParse(string value, out List<IPAddressRange> netRange)
        {
            try
            {
                netRange = FallbackRangeParser.ExpandRanges(value);
            }
            catch(Exception)
            {
                netRange = null;
            }

            return netRange != null && netRange.Any();
        }

        public bool RemoveAddress(IPAddress address) => _ipAddresses.Remove(address);

        public bool RemoveRange(IPAddressRange range) => _ipRanges.Remove(range);

        /// <summary>
        /// Removes only the first resolver whose name matches exactly, and returns false when none
        /// does.
        /// </summary>
        public bool RemoveHostname(string hostname)
        {
            var host = _hostnames.FirstOrDefault(x => x.Hostname == hostname);
            return host != null && _hostnames.Remove(host);
        }

        /// <summary>
        /// Hostnames match only by their last resolved IPAddress, with no lookup here, so an
        /// unresolved hostname never matches.
        /// </summary>
        public bool Contains(IPAddress address)
        {
            return _ipAddresses.Contains(address) ||
                   _ipRanges.Any(x => x.Contains(address)) ||
                   (_hostnames?.Any(x => x.IPAddress?.Equals(address) ?? false) ?? false);
        }

        /// <summary>
        /// Subtracts the listed addresses that lie inside the range so Count does not count them
        /// twice: if AddressCount gives 4 and one listed address falls in the range, the result is
        /// 3.
        /// </summary>
        public ulong RangeCount(IPAddressRange ipRange)
        {
            ulong dupes = 0;
            
            foreach (var address in _ipAddresses)
            {
                if (ipRange.Contains(address)) dupes++;
            }

            return ipRange.AddressCount() - dupes;
        }

        public ulong HostnamesCount()
        {
            var dedupHostnames = new List<string>();
            
            var uniqueIps = new List<IPAddress>();
            
            foreach (var host in _hostnames)
            {
                if (!dedupHostnames.Contains(host.Hostname))
                {
                    if (host.IPAddress == null)
                    {
                        dedupHostnames.Add(host.Hostname);
                    }
                    else
                    {
                        if (!uniqueIps.Contains(host.IPAddress)) uniqueIps.Add(host.IPAddress);
                    }
                }
            }
            
            int dupesCount = 0;
            
            foreach(var ip in uniqueIps)
            {
                if (_ipAddresses.Contains(ip) || _ipRanges.Any(x => x.Contains(ip))) dupesCount++;
            }
            
            return (ulong)(dedupHostnames.Count + uniqueIps.Count - dupesCount);
        }

        public IEnumerable<Tuple<object, IPAddress>> ResolveIPs(CancellationToken cancellation)
        {
            // Being an iterator, this wait runs on the first MoveNext rather than at the call;
            // entries whose timer is still running answer from cache, and cancellation ends the
            // wait with OperationCanceledException.
            Task.WaitAll(_hostnames?.Select(x => x.ResolveIp()).ToArray() ?? new Task[0], cancellation);

            foreach (var address in _ipAddresses)
            {
                // The first item records the source: the address itself, the range, or the
                // hostname string.
                yield return new Tuple<object, IPAddress>(address, address);
            }

            foreach (var range in _ipRanges)
            {
                foreach (var address in range)
                {
                    // Stops walking a range that was removed from the collection while enumeration
                    // is in progress.
                    if (!_ipRanges.Contains(range)) break;

                    if (!_ipAddresses.Contains(address))
                    {
                        yield return new Tuple<object, IPAddress>(range, address);
                    }
                }
            }

            if (_hostnames != null)
            {
                foreach (var hostname in _hostnames)
                {
                    // An unresolved hostname is still yielded, with a null address, while a
                    // resolved one is yielded only if no address or range covers its IP.
                    if (hostname.IPAddress == null || (!_ipAddresses.Contains(hostname.IPAddress) && !_ipRanges.Any(x => x.Contains(hostname.IPAddress))))
                    {
                        yield return new Tuple<object, IPAddress>(hostname.Hostname, hostname.IPAddress);
                    }
                }
            }
        }

        /// <summary>
        /// Enumerating blocks on hostname resolution and can yield null for unresolved hostnames.
        /// </summary>
        public IEnumerator<IPAddress> GetEnumerator() => ResolveIPs(CancellationToken.None).Select(x => x.Item2).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public IEnumerable<string> ToStrings()
        {
            // Union drops exact duplicate strings; the order is addresses, ranges, then hostnames,
            // unlike SourceItems.
            IEnumerable<string> ipRanges = _ipAddresses.Select(x => x.ToString()).Union(_ipRanges.Select(x => x.ToString()));
            return ipRanges.Union(_hostnames?.Select(x => x.Hostname) ?? new string[] { });
        }

        public override string ToString() => ToStrings().Join(", ");

        /// <summary>
        /// Adds each range's count less its listed addresses, the address count and HostnamesCount,
        /// using the last resolved IPs without a lookup.
        /// </summary>
        public ulong Count() => _ipRanges.Select(x => RangeCount(x)).Concat(new[] { (ulong)_ipAddresses.Count, HostnamesCount() }).Sum();
    }
}

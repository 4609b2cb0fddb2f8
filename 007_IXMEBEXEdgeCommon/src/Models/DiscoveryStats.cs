/*
 * Tracks progress of a discovery scan in buckets for single IP addresses, hostnames and one per
 * address range, each a Counts object with its own lock. The constructor sizes the buckets,
 * UpdateRanges resizes them when the scan set changes, and StartScan and CompleteScan route each
 * scanned object to its bucket by runtime type and bump a counter. Top-level totals and
 * percentages sum over all buckets, and after a counter change the status callback gets the
 * detailed text, at most once per interval. MarkDiscoveryComplete sets EndTime, which switches
 * ToString to an idle summary.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Text;
using IXMEBEX.Edge.Common.Helpers;
using NetTools;

namespace IXMEBEX.Edge.Common.Models
{
    public class DiscoveryStats
    {
        /// <summary>
        ///     The time that the scan started
        /// </summary>
        public DateTimeOffset StartTime { get; }

        /// <summary>
        ///     The time that the scan ended
        /// </summary>
        public DateTimeOffset? EndTime { get; private set; }

        /// <summary>
        ///     The amount of time the scan has been running, or ran until it ended
        /// </summary>
        public TimeSpan Duration => (EndTime ?? DateTimeOffset.Now).Subtract(StartTime);

        /// <summary>
        ///     Counts relating to IPAddresses in the range
        /// </summary>
        public Counts Addresses { get; }

        /// <summary>
        ///     Counts relating to Hostnames in the range
        /// </summary>
        public Counts Hostnames { get; }

        /// <summary>
        ///     Counts relating to **ranges** in the range, not IPAddresses.
        /// </summary>
        public ConcurrentDictionary<IPAddressRange, Counts> Ranges { get; }

        /// <summary>
        ///     Gets the amount of counted items
        /// </summary>
        public ulong Total => (Addresses?.Total ?? 0) + (Hostnames?.Total ?? 0) + (Ranges?.Values.Select(x => x.Total).Sum() ?? 0);

        /// <summary>
        ///     Gets the amount of items that have begun to be scanned
        /// </summary>
        public ulong Started => (Addresses?.Started ?? 0) + (Hostnames?.Started ?? 0) + (Ranges?.Values.Select(x => x.Started).Sum() ?? 0);

        /// <summary>
        ///     Gets the amount of items that have been scanned and found
        /// </summary>
        public ulong Found => (Addresses?.Found ?? 0) + (Hostnames?.Found ?? 0) + (Ranges?.Values.Select(x => x.Found).Sum() ?? 0);

        /// <summary>
        ///     Gets the amount of items that have been scanned but nothing was found
        /// </summary>
        public ulong RuledOut => (Addresses?.RuledOut ?? 0) + (Hostnames?.RuledOut ?? 0) + (Ranges?.Values.Select(x => x.RuledOut).Sum() ?? 0);

        /// <summary>
        ///     Gets the amount of items that are being scanned right now
        /// </summary>
        public ulong Discovering => (Addresses?.Discovering ?? 0) + (Hostnames?.Discovering ?? 0) + (Ranges?.Values.Select(x => x.Discovering).Sum() ?? 0);

        /// <summary>
        ///     Gets the same string as `ToString()`
        /// </summary>
        public string OverallStatus => ToString();

        /// <summary>
        /// Finished items (found plus ruled out) over the summed Total; callers check Total &gt; 0
        /// first so a zero total yields null instead of dividing by zero. For example Found 3,
        /// RuledOut 5 and Total 16 give 50.
        /// </summary>
        private double GetPercentComplete()
        {
            return 100d * (this.Found + this.RuledOut) / this.Total;
        }

        /// <summary>
        ///     Gets the percent of counted items that have been scanned
        /// </summary>
        public double? PercentComplete => Total > 0 ? GetPercentComplete() : (double?) null;

        /// <summary>
        ///     Gets the percent of counted items that have been scanned **as a string**
        /// </summary>
        public string PercentCompleteString => Total > 0 ? $"{GetPercentComplete():n1}%" : null;
        /// <summary>
        /// Serializes status callbacks and guards _lastStatusCallback across scanning threads.
        /// </summary>
        private readonly object _statusCallbackLock = new object();
        /// <summary>
        /// Starting at MinValue lets the first counter change fire the callback straight away for
        /// any ordinary interval.
        /// </summary>
        private DateTimeOffset _lastStatusCallback = DateTimeOffset.MinValue;

        /// <summary>
        /// Each bucket's total is set here from the collection: the count of single addresses, the
        /// count for each source range, and the hostname count; StartTime is taken now, so Duration
        /// measures from construction.
        /// </summary>
        public DiscoveryStats(IpRangeCollection scanRange, Action<string> statusCallback, TimeSpan statusCallbackInterval)
        {
            StartTime = DateTimeOffset.Now;

            StatusCallback = statusCallback;
            StatusCallbackInterval = statusCallbackInterval;

            Addresses = new Counts(scanRange.SourceAddresses.Count());
            // ToDictionary throws if SourceRanges holds the same range twice; the copy into a
            // ConcurrentDictionary makes later per-key updates atomic.
            Ranges = new ConcurrentDictionary<IPAddressRange, Counts>(scanRange.SourceRanges.ToDictionary(x => x, x => new Counts(scanRange.RangeCount(x))));
            Hostnames = new Counts(scanRange.HostnamesCount());
        }

        /// <summary>
        /// An IPAddressRange gets its own entry, created on first sight with a total from
        /// AddressCount(); an IPAddress maps to Addresses and a string to Hostnames. Any other type
        /// returns null, which makes StartScan and CompleteScan do nothing.
        /// </summary>
        private Counts GetCountObject(object scanObject)
        {
            switch (scanObject)
            {
                case IPAddressRange range:
                    return Ranges.GetOrAdd(range, c => new Counts(range.AddressCount()));

                case IPAddress _:
                    return Addresses;

                case string _:
                    return Hostnames;

                default:
                    return null;
            }
        }

        private Action<string> StatusCallback { get; }
        private TimeSpan StatusCallbackInterval { get; }

        /// <summary>
        ///     Ensures that the counters still include and totals up the ranges in the specified <paramref name="scanRange" />
        /// </summary>
        public void UpdateRanges(IpRangeCollection scanRange)
        {
            // Totals are overwritten, not added to, so progress counters carry over while the
            // denominator follows the new collection.
            this.Addresses.SetTotal(scanRange.SourceAddresses.Count());

            foreach (var range in scanRange.SourceRanges)
            {
                // A new range gets a fresh Counts; an existing one keeps its counters and only its
                // total changes, so repeating the call with the same collection leaves the
                // counters unchanged.
                Ranges.AddOrUpdate(range, _ => new Counts(scanRange.RangeCount(range)), (_, existingCounts) =>
                {
                    existingCounts.SetTotal(scanRange.RangeCount(range));
                    return existingCounts;
                });
            }

            this.Hostnames.SetTotal(scanRange.HostnamesCount());

            // Ranges that are no longer in the scan range need marked for removal or flat-out removed
            foreach (var oldRange in Ranges.Keys.Except(scanRange.SourceRanges))
            {
                // Skips a key that another thread removed after the key list was read.
                if (!Ranges.TryGetValue(oldRange, out var existingCounts)) continue;

                // A range with scanning already begun stays so its results still count, but is
                // flagged Removed, which pins its percent at 100; an untouched range is dropped
                // outright.
                if (existingCounts.Started > 0)
                    existingCounts.MarkRemoved();
                else
                    Ranges.TryRemove(oldRange, out _);
            }
        }

        /// <summary>
        ///     Increments the "scanning started" counter.
        /// </summary>
        /// <remarks>
        ///     `Counts.PercentComplete` is now correlated with this accounting for progress
        /// </remarks>
        public void StartScan(object scanObject)
        {
            var scanCounts = GetCountObject(scanObject);

            if (scanCounts == null) return;

            scanCounts.IncrementStarted();
            InvokeStatusCallback();
        }

        /// <summary>
        ///     Increments the appropriate "scanning completed" counter
        /// </summary>
        /// <remarks>
        ///     For instance, if a device at 127.0.0.5 was found in the scan, then the value of
        ///     `Addresses.Found` would be incremented and `Addresses.PercentComplete`
        ///     will include it.
        /// </remarks>
        public void CompleteScan(object scanObject, DeviceDiscoveryResult scanResult)
        {
            var scanCounts = GetCountObject(scanObject);

            if (scanCounts == null) return;

            // Only FoundNew and FoundExisting count as found; any other result value counts as
            // ruled out.
            switch (scanResult)
            {
                case DeviceDiscoveryResult.FoundNew:
                case DeviceDiscoveryResult.FoundExisting:
                    scanCounts.IncrementFound();
                    break;

                default:
                    scanCounts.IncrementRuledOut();
                    break;
            }

            InvokeStatusCallback();
        }

        /// <summary>
        /// The interval check and the callback both run inside the lock, so concurrent scanners
        /// never report twice in one interval, but a slow callback holds up every other StartScan
        /// or CompleteScan reaching this point. With a 5-second interval, a change 4 s after the
        /// last report is skipped and one 6 s after reports; force skips the check.
        /// </summary>
        private void InvokeStatusCallback(bool force = false)
        {
            lock (_statusCallbackLock)
            {
                // Needs strictly more than the interval to have passed; exactly equal is skipped.
                if (!force && !(DateTimeOffset.Now.Subtract(_lastStatusCallback) > StatusCallbackInterval)) return;

                StatusCallback?.Invoke(ToString(true));
                // Stamped after the callback returns, so the next interval is measured from when
                // reporting finished.
                _lastStatusCallback = DateTimeOffset.Now;
            }
        }

        public void MarkDiscoveryComplete()
        {
            EndTime = DateTimeOffset.Now;
        }

        public override string ToString()
        {
            return ToString(false);
        }

        public string ToString(bool detailed)
        {
            // Once EndTime is set and later than StartTime, the idle summary wins even for
            // detailed requests, reporting Found against Started.
            if (this.EndTime.HasValue && this.EndTime > this.StartTime) return $"Idle. Last scan at {this.EndTime} found {this.Found:n0} devices on {this.Started:n0} IPs in {this.Duration:g}";
            if (this.Total == 0) return "0 IPs";

            var sb = new StringBuilder();
            sb.Append($"Discovering: {this.PercentCompleteString} completed of {this.Total:n0} IPs (time: {this.Duration:g})");

            if (!detailed) return sb.ToString();

            AppendRangeDetails(sb);
            return sb.ToString();
        }

        /// <summary>
        /// One line per non-empty bucket: single IPs first, then each range in the dictionary's
        /// enumeration order, then hostnames; each line begins with a newline so it follows the
        /// summary.
        /// </summary>
        public void AppendRangeDetails(StringBuilder builder)
        {
            Addresses.AppendIfNonZero(builder, "\n * Individual IPs: ");
            foreach (var kvp in Ranges)
            {
                kvp.Value.AppendIfNonZero(builder, $"\n * {kvp.Key}: ");
            }
            Hostnames.AppendIfNonZero(builder, "\n * Hostnames: ");
        }

        /// <summary>
        /// Counters for one bucket; the private helpers assume _incrementLock is held, and the
        /// counter getters and mutators take it. Invariant: _started is never below _found +
        /// _ruledOut.
        /// </summary>
        public class Counts
        {
            private ulong _total;
            private ulong _started;
            private ulong _found;
            private ulong _ruledOut;

            public bool Removed { get; private set; }

            private readonly object _incrementLock = new object();

            internal Counts(int total) : this((ulong) total) { }

            internal Counts(ulong total)
            {
                SetTotal(total);
            }

            /// <summary>
            /// With no known total (zero), the started count stands in, so a bucket fed only by
            /// scans still reports a percentage: _total 0, _started 4, _found 1, _ruledOut 1 gives
            /// 50.
            /// </summary>
            private ulong GetTotal()
            {
                return _total > 0 ? _total : _started;
            }

            private double? GetPercentComplete()
            {
                if (this.Removed) return 100D;

                var total = this.GetTotal();
                return total > 0 ? 100D * (this._found + this._ruledOut) / total : (double?) null;
            }

            private ulong GetDiscovering()
            {
                // Items started but not yet found or ruled out; cannot wrap below zero because
                // FixStartedValue runs after every completion increment.
                return _started - (_found + _ruledOut);
            }

            /// <summary>
            /// Covers completions reported without a matching StartScan: if found becomes 1 while
            /// started is 0, started is raised to 1 so Discovering stays 0.
            /// </summary>
            private void FixStartedValue()
            {
                if (_started < _found + _ruledOut) _started = _found + _ruledOut;
            }

            public ulong Total
            {
                get
                {
                    lock (_incrementLock)
                    {
                        return GetTotal();
                    }
                }
            }

            public ulong Started
            {
                get
                {
                    lock (_incrementLock)
                    {
                        return _started;
                    }
                }
            }

            public ulong Found
            {
                get
                {
                    lock (_incrementLock)
                    {
                        return _found;
                    }
                }
            }

            public ulong RuledOut
            {
                get
                {
                    lock (_incrementLock)
                    {
                        return _ruledOut;
                    }
                }
            }

            public ulong Discovering
            {
                get
                {
                    lock (_incrementLock)
                    {
                        return GetDiscovering();
                    }
                }
            }

            public double? PercentComplete
            {
                get
                {
                    lock (_incrementLock)
                    {
                        return GetPercentComplete();
                    }
                }
            }

            public string PercentCompleteString
            {
                get
                {
                    lock (_incrementLock)
                    {
                        return GetPercentComplete().HasValue ? $"{GetPercentComplete():n1}%" : null;
                    }
                }
            }

            internal void IncrementStarted()
            {
                lock (_incrementLock)
                {
                    _started++;
                }
            }

            internal void IncrementFound()
            {
                lock (_incrementLock)
                {
                    _found++;
                    FixStartedValue();
                }
            }

            internal void IncrementRuledOut()
            {
                lock (_incrementLock)
                {
                    _ruledOut++;
                    FixStartedValue();
                }
            }

            internal void SetTotal(ulong total)
            {
                lock (_incrementLock)
                {
                    _total = total;
                }
            }

            /// <summary>
            /// Rejects negative values before the cast to ulong, which would otherwise wrap to a
            /// huge total.
            /// </summary>
            internal void SetTotal(int total)
            {
                if (total < 0) throw new ArgumentOutOfRangeException(nameof(total));

                SetTotal((ulong) total);
            }

            internal void MarkRemoved()
            {
                this.Removed = true;
            }

            /// <summary>
            /// Writes nothing for a bucket with no total and no starts; otherwise the prefix, then
            /// Found, Ruled out and Discovering parts only when non-zero, each followed by ", ",
            /// and last either "Removed from scan" or the percent. Total 10, started 5, found 2,
            /// ruled out 3 gives "Found 2, Ruled out 3, 50.0% Complete".
            /// </summary>
            internal void AppendIfNonZero(StringBuilder builder, string prefix = null)
            {
                lock (_incrementLock)
                {
                    if (_total <= 0 && _started <= 0) return;

                    builder.Append(prefix);
                    if (_found > 0) builder.Append("Found ").Append(_found).Append(", ");
                    if (_ruledOut > 0) builder.Append("Ruled out ").Append(_ruledOut).Append(", ");
                    var discovering = GetDiscovering();
                    if (discovering > 0) builder.Append("Discovering ").Append(discovering).Append(", ");
                    if (this.Removed) builder.Append("Removed from scan");
                    else
                    {
                        var percent = GetPercentComplete();
                        if (percent.HasValue)
                            builder.AppendFormat("{0:n1}", percent).Append("% Complete");
                    }
                }
            }

            public override string ToString()
            {
                // Total includes the started fallback, so "n/a" appears only with neither a total
                // nor any start.
                if (this.Total == 0) return "n/a";

                var sb = new StringBuilder();
                AppendIfNonZero(sb);

                return sb.ToString();
            }
        }
    }
}

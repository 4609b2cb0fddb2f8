/*
 * Keeps a concurrent set of devices keyed by device key and answers queries over it: lookups by
 * key or network endpoint, which scan intervals each device has due or stalled, and summary counts
 * of collected data and scan states. The scheduling queries ask each Device for its own due or
 * stalled intervals and scan statuses, then filter and order the pairs. Keys are unique, and Add
 * rejects a duplicate instead of replacing it.
 */
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace IXMEBEX.Edge.Engine
{

    public class DeviceRepository
    {

        public class DeviceStats
        {

            public int DataPoints { get; internal set; }
            public int Devices { get; internal set; }
            public int NullDataPoints { get; internal set; }
            public int DevicesPending { get; set; }
            public int DevicesAllRawValues { get; set; }

        }

        public class OverallScanStats
        {

            public int DueNow { get; set; }

            public int DueInInterval { get; set; }

            /// <summary>
            /// Filled from statuses in the Overdue state.
            /// </summary>
            public int Due1MinuteAgo { get; set; }

            public int NeverScanned { get; set; }

        }

        private ConcurrentDictionary<string, Device> Devices { get; } = new ConcurrentDictionary<string, Device>();

        public IEnumerable<KeyValuePair<Device, ScanIntervals>> GetDeviceScansStalled(DateTime maxLastStartedTime) =>
            Devices
                .Select(device =>
                {

                    var result = device.Value.GetIntervalsStalled(maxLastStartedTime);

                    // A default pair has a null Key, so the Where below drops devices whose result
                    // is None.
                    return
                        result == ScanIntervals.None ?
                            default(KeyValuePair<Device, ScanIntervals>) :
                            new KeyValuePair<Device, ScanIntervals>(device.Value, result);

                })
                .Where(x => x.Key != null);

        /// <summary>
        /// Uses the current UTC time as the due cutoff.
        /// </summary>
        public IEnumerable<KeyValuePair<Device, ScanIntervals>> GetDeviceScansDue() =>
            GetDeviceScansDue(DateTime.UtcNow);

        /// <summary>
        /// Devices with any interval in progress are skipped. The rest sort first by whether they
        /// have no NotStarted status, so devices with a never-started interval come first, because
        /// false sorts before true. Ties are broken by each device's earliest NextScanDue. For
        /// example, a device with a NotStarted status precedes one whose earliest due time is
        /// sooner.
        /// </summary>
        public IEnumerable<KeyValuePair<Device, ScanIntervals>> GetDeviceScansDue(DateTime dueAsOf) =>
            Devices
                .Select(device =>
                {

                    var result = device.Value.GetIntervalsDue(dueAsOf);

                    return
                        result == ScanIntervals.None ?
                            default(KeyValuePair<Device, ScanIntervals>) :
                            new KeyValuePair<Device, ScanIntervals>(device.Value, result);

                })
                .Where(x => x.Key != null)
                .Where(x => !x.Key.GetScanStatus().Any(status => status.Status == ScanStatus.ScanState.InProgress))
                .OrderBy(x => (
                    !x.Key.GetScanStatus().Any(status => status.Status == ScanStatus.ScanState.NotStarted),
                    x.Key.GetScanStatus().Min(status => status.NextScanDue)
                ));

        public Device Add(Device device)
        {
            // TryAdd leaves an existing entry untouched, so a clash surfaces as an exception
            // naming the key.
            if (Devices.TryAdd(device.Key, device))
                return device;
            throw new ArgumentException("Cannot add duplicate device: " + device.Key);
        }

        public bool Remove(string key) =>
            Devices.TryRemove(key, out var _);

        public bool Remove(Device device) =>
            Remove(device.Key);

        /// <summary>
        /// Matches on address alone. With several devices at one address on different ports, the
        /// one returned depends on dictionary enumeration order. Returns null when nothing matches.
        /// </summary>
        [Obsolete("Use Get(IPEndPoint)")]
        public NetworkDevice Get(IPAddress ipAddress) =>
            (NetworkDevice)Devices.FirstOrDefault(x => x.Value is NetworkDevice existing && existing.Endpoint.Address.Equals(ipAddress)).Value;

        /// <summary>
        /// Needs both address and port to match, and only considers NetworkDevice entries.
        /// </summary>
        public NetworkDevice Get(IPEndPoint endpoint) =>
            (NetworkDevice)Devices.FirstOrDefault(x => x.Value is NetworkDevice existing && existing.Endpoint.Equals(endpoint)).Value;

        public bool TryGetValue(string key, out Device device) => 
            Devices.TryGetValue(key, out device);

        /// <summary>
        /// Tries the exact key first, then treats the text as an endpoint, passing the configured
        /// SNMP default port to the parser.
        /// </summary>
        public bool TryGetByKeyOrIP(string keyOrIp, out Device device)
        {

            if (string.IsNullOrWhiteSpace(keyOrIp))
            {
                // Blank input never reaches the dictionary or the parser.
                device = default;
                return false;
            }

            if (TryGetValue(keyOrIp, out device))
                return true;

            if (IPEndpointHelper.TryParse(keyOrIp, AppConfig.SNMPDefaultPort, out var endpoint))
            {
                device = Get(endpoint);
                return device != null;
            }

            // Here device still holds the default set by the failed TryGetValue.
            return false;

        }

        public bool ContainsIP(IPAddress ipAddress) =>
            Devices.Any(x => x.Value is NetworkDevice existing && existing.Endpoint.Address.Equals(ipAddress));


        /// <summary>
        /// The bag is a snapshot, so later adds or removes in the repository do not change it.
        /// </summary>
        public ConcurrentBag<Device> GetDevices() =>
            new ConcurrentBag<Device>(Devices.Values);

        public ConcurrentBag<Device> GetDevices(Func<Device, bool> predicate) =>
            new ConcurrentBag<Device>(Devices.Values.Where(predicate));

        public int Count => 
            Devices.Count;

        /// <summary>
        /// Devices with null Data count as pending and add zero data points. DevicesAllRawValues
        /// also counts a device whose Data is empty, because All is true for an empty sequence.
        /// </summary>
        public DeviceStats GetDeviceStats() =>
            new DeviceStats
            {
                Devices = Devices.Count,
                DataPoints = Devices.Values.Sum(x => x.Data?.Count() ?? 0),
                DevicesPending = Devices.Values.Count(x => x.Data == null),
                NullDataPoints = Devices.Values.Sum(x => x.Data?.Count(y => y.Value == null) ?? 0),
                DevicesAllRawValues = Devices.Values.Count(x => x.Data != null && x.Data.All(y => y.Value != null))
            };

        public OverallScanStats GetOverallScanStats(TimeSpan dueInInterval)
        {

            // This is a deferred query, so each Count below re-reads every device's statuses.
            var scanStatuses =
                Devices.Values
                    .SelectMany(device => device.GetScanStatus());

            // The cutoff is fixed once. With a 5 minute interval taken at 12:00, Idle statuses due
            // up to 12:05 inclusive are counted.
            var dueInIntervalCutoff = DateTime.UtcNow.Add(dueInInterval);

            return new OverallScanStats
            {
                NeverScanned = scanStatuses.Count(x => x.Status == ScanStatus.ScanState.NotStarted),
                Due1MinuteAgo = scanStatuses.Count(x => x.Status == ScanStatus.ScanState.Overdue),
                DueNow = scanStatuses.Count(x => x.Status == ScanStatus.ScanState.Due),
                DueInInterval = scanStatuses.Count(x => x.Status == ScanStatus.ScanState.Idle
                    && x.NextScanDue <= dueInIntervalCutoff)
            };

        }

    }

}

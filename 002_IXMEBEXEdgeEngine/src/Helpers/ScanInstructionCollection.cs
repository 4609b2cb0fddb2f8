/*
 * Keeps device datapoints in a concurrent dictionary keyed by scan instruction id, matched without
 * regard to case, and offers add, update, remove and enumeration over it. Every lookup goes
 * through GetKey, so ids differing only in letter case or in leading or trailing semicolons share
 * one entry.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class ScanInstructionCollection : IEnumerable<DeviceDatapoint>
    {
        protected ConcurrentDictionary<string, DeviceDatapoint> _items { get; } =
            new ConcurrentDictionary<string, DeviceDatapoint>(StringComparer.InvariantCultureIgnoreCase);

        public ScanInstructionCollection()
        {

        }

        public System.Collections.Generic.IEnumerator<DeviceDatapoint> GetEnumerator()
        {
            return _items.Values.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public static string GetKey(DeviceDatapoint dp)
        {
            // Strips semicolons from both ends and appends exactly one, so "abc;;", ";abc" and
            // "abc" all map to "abc;".
            return dp.ScanInstructionId.Trim(';') + ";";
        }

        public bool TryRemove(DeviceDatapoint dp, Action<DeviceDatapoint> removed)
        {
            return TryRemove(GetKey(dp), removed);
        }

        private bool TryRemove(string key, Action<DeviceDatapoint> removed)
        {
            DeviceDatapoint dp;
            if (!_items.TryRemove(key, out dp))
            {
                return false;
            }
            // The callback runs only after a successful removal and receives the value that was
            // actually stored, not the argument.
            removed.Invoke(dp);
            return true;
        }

        public void Clear()
        {
            _items.Clear();
        }

        public bool TryAdd(IEnumerable<DeviceDatapoint> deviceDatapoints)
        {
            _items.AddRange(deviceDatapoints.Select(x => new KeyValuePair<string, DeviceDatapoint>(GetKey(x), x)));
            return true;
        }

        public bool TryAdd(DeviceDatapoint deviceDatapoint)
        {
            // Adding a datapoint whose key is already present keeps the stored one and returns
            // false.
            if (_items.TryAdd(GetKey(deviceDatapoint), deviceDatapoint))
            {
                return true;
            }

            return false;
        }

        public bool TryUpdate(DeviceDatapoint deviceDatapoint)
        {
            string key = GetKey(deviceDatapoint);
            DeviceDatapoint existing;
            // Replaces the entry only if it exists and still holds the value just read; a
            // concurrent change between the read and the update makes this return false instead of
            // overwriting.
            return _items.TryGetValue(key, out existing) && _items.TryUpdate(key, deviceDatapoint, existing);
        }
    }
}

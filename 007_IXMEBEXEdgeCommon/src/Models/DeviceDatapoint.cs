/*
 * Links one scan instruction on a device to the runner that scans it and the intervals it belongs
 * to, and keeps its last value.
 */
using IXMEBEX.Edge.Common.Scanning;
using DeepEqual.Syntax;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Common.Models
{
    public class DeviceDatapoint
    {
        public DeviceDatapoint(Device device, string scanInstructionId, IScanRunner scanRunner, ScanIntervals scanIntervalTypes)
        {
            Device = device;
            ScanInstructionId = scanInstructionId;
            ScanRunner = scanRunner;
            ScanIntervalTypes = scanIntervalTypes;
        }

        public IEnumerable<ScannedData> Value { get; private set; }

        public DateTimeOffset LastUpdated { get; private set; }

        public ScanIntervals ScanIntervalTypes { get; }

        [JsonIgnore]
        public Device Device { get; }

        public string ScanInstructionId { get; }

        [JsonIgnore]
        public IScanRunner ScanRunner { get; }

        public bool SetValue(IEnumerable<ScannedData> value)
        {
            // LastUpdated moves on every call, even when the value is unchanged, and uses local
            // rather than UTC time.
            LastUpdated = DateTimeOffset.Now;

            // DeepEqual compares by structure, so a new list with the same contents returns false
            // and keeps the old reference.
            if (Value.IsDeepEqual(value))
            {
                return false;
            }

            Value = value;
            return true;
        }
    }
}

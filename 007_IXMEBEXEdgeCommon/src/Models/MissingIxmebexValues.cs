/*
 * Pairs a map of named DataValue entries with the device IP address string they belong to.
 */
using System.Collections.Generic;

namespace IXMEBEX.Edge.Common.Models
{
    public class MissingIxmebexValues
    {
        public Dictionary<string, DataValue> MissingData { get; set; }
        public string DeviceIpAddress { get; set; }
    }
}

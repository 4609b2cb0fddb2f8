/*
 * Groups one server device's data values for one interval; ToString prints a header line, then
 * each value on its own " * " line, adding nothing when DataValues is null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Models
{
    public class DataValuePacket
    {
        public IEnumerable<DataValue> DataValues { get; set; } 

        public string ServerDeviceId { get; set; }

        public ScanIntervals Interval { get; set; }

        public override string ToString()
        {
            return $"{ServerDeviceId} {Interval} {Environment.NewLine}" +
                DataValues?.Select(x => $" * {x}").Join(Environment.NewLine);
        }
    }
}

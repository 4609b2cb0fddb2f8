/*
 * Tracks a device's connection status, retry count and interruption time.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class DeviceState
    {
        public DeviceStatus State { get; set; }
        public int Retries { get; set; } = 0;
        public DateTime InterruptionTime { get; set; }

        public override string ToString()
        {
            // Parts appear only when set: with the default MinValue time and two retries it prints
            // "Connected (2 retries)".
            return State.ToString() + (InterruptionTime > DateTime.MinValue ? $" {InterruptionTime}" : "") + 
                (Retries > 0 ? $" ({Retries} retries)"  : "");
        }
    }
}

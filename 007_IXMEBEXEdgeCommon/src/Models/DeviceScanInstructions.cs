/*
 * Lists one device's scan instructions, taken from a scan definition file.
 */
using Newtonsoft.Json;
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class DeviceScanInstructions
    {
        public string Key { get; set; }

        [Obsolete("Replaced by Key in IXMEBEX 1.5.0")]
        public string IpAddress { get; set; }

        public string ServerDeviceId { get; set; }

        public string ScanDefinitionFileName { get; set; }

        public ScanInstruction[] Scan { get; set; }

        /// <summary>
        /// Falls back to the obsolete IpAddress when Key is missing; JsonIgnore keeps it out of
        /// serialized output.
        /// </summary>
        [JsonIgnore]
        public string KeyOrIp => Key ?? IpAddress;
    }
}

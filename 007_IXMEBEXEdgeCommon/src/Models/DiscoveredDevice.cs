/*
 * Carries what discovery found about one device, including SNMP and zero-configuration details,
 * extra key-value data and its connection state.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Common.Models
{
    public class DiscoveredDevice
    {
        public string Key { get; set; }

        public string IpAddress { get; set; }

        public string Name { get; set; }

        public bool AlwaysUseMdfExact { get; set; }

        public DiscoveredSnmpDetails Snmp { get; set; }

        public DiscoveredZeroConfDetails ZeroConf { get; set; }

        public Dictionary<string, string> GenericDiscoveryData { get; set; }

        public string Thumbprint { get; set; }

        public DeviceState DeviceState { get; set; }

        public override string ToString()
        {
            // Prints the key, or the IP address when there is no key, then a semicolon and the
            // SNMP details, which are empty when Snmp is null.
            return $"{KeyOrIp};{Snmp?.ToString(false)}";
        }

        [JsonIgnore]
        public string KeyOrIp => Key ?? IpAddress;
    }
}

/*
 * Describes one network adapter and formats it as an indented summary of several lines.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class IxmebexNetworkInfo
    {
        public string DeviceName { get; set; }

        public string MAC { get; set; }

        public string IP { get; set; }

        public string SubnetMask { get; set; }

        public string Gateway { get; set; }

        public string[] DnsServers { get; set; }

        public string DnsSuffix { get; set; }

        public string[] DiscoveredEndpoints { get; set; }

        public string ToDisplaySummary()
        {
            return $"  Device: {DeviceName}{Environment.NewLine}" +
                $"  IP/Subnet: {IP}/{SubnetMask?.TrimStart('/')}{Environment.NewLine}" +
                $"  Gateway: {Gateway}{Environment.NewLine}" +
                $"  DNS Servers: {DnsServers?.Join(", ")}{Environment.NewLine}" +
                $"  DNS Suffix: {DnsSuffix}{Environment.NewLine}" +
                $"  Discovered Endpoints: {DiscoveredEndpoints?.Join(", ")}";
        }
    }
}

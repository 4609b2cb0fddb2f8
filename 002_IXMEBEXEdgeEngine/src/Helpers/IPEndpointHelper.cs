using System.Net;
using IXMEBEX.Edge.Common.Communication;

namespace IXMEBEX.Edge.Engine
{
    public static class AppConfig
    {
        public const int SNMPDefaultPort = SnmpEndpoint.DefaultPort;
    }

    public static class IPEndpointHelper
    {
        /// <summary>Parses "address" or "address:port" (IPv6 as "[address]:port"), using <paramref name="defaultPort"/> when none is given.</summary>
        public static bool TryParse(string value, int defaultPort, out IPEndPoint endpoint)
        {
            endpoint = null;
            value = value?.Trim();
            if (string.IsNullOrEmpty(value))
                return false;

            if (IPAddress.TryParse(value, out var address))
            {
                endpoint = new IPEndPoint(address, defaultPort);
                return true;
            }

            var separator = value.LastIndexOf(':');
            if (separator <= 0 || !int.TryParse(value.Substring(separator + 1), out var port) || port < IPEndPoint.MinPort || port > IPEndPoint.MaxPort
                || !IPAddress.TryParse(value.Substring(0, separator).Trim('[', ']'), out address))
                return false;

            endpoint = new IPEndPoint(address, port);
            return true;
        }
    }
}

using System;
using IXMEBEX.Edge.Common;

namespace IXMEBEX.Edge.Engine
{
    public class DiscoveryController
    {
        /// <summary>How long a host name in the scan ranges keeps the address it resolved to.</summary>
        public static TimeSpan IncludeEndpointsDnsCacheTime { get; } = 10.Minutes();
    }
}

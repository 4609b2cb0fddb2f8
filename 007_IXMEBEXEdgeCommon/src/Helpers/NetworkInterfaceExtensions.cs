using System;
using System.Net.NetworkInformation;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class NetworkInterfaceExtensions
    {
        /// <summary>Whether the address was formed from the link-layer address; false where the runtime does not tell.</summary>
        public static bool IsLinkLayerAddress(this UnicastIPAddressInformation address)
        {
            try
            {
                return address.SuffixOrigin == SuffixOrigin.LinkLayerAddress;
            }
            catch (Exception ex) when (ex is NotImplementedException || ex is PlatformNotSupportedException)
            {
                return false;
            }
        }
    }
}

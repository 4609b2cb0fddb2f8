/*
 * Holds proxy settings: proxy type, address, whether authentication is used, and the login and
 * password for it.
 */
namespace IXMEBEX.Edge.Engine.Models
{
    public class IceProxyConfig
    {
        public IceProxyConfig()
        {
        }

        public ICEProxyType ProxyType { get; set; }
        public string ProxyAddress { get; set; }
        public bool ProxyAuthenticate { get; set; }
        public string ProxyLogin { get; set; }
        public string ProxyPassword { get; set; }
    }
}

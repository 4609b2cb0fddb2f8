namespace IXMEBEX.Edge.Engine.Models
{
    public enum ICEProxyType
    {
        iceptNoProxy = 0,
        iceptAutoDetect = 1,
        iceptNamed = 2,
        iceptLoggedOnUser = 3,
        iceptAutoConfigUrl = 4,
    }
}

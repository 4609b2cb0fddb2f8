/*
 * A BeamSession that also records the IP address or host name it targets.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class RemoteDeviceAdminSession : BeamSession
    {
        public string IpOrHost { get; set; }
    }
}

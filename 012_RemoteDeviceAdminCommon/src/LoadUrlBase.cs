/*
 * Abstract base that gives derived request messages a shared RequestId property.
 */
namespace RemoteDeviceAdmin.Common
{
    public abstract class LoadUrlBase
    {
        public string RequestId { get; set; }
    }
}

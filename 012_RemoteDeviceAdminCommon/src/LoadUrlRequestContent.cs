/*
 * Request message carrying a body and a Chunk number; Complete starts true unless set.
 */
namespace RemoteDeviceAdmin.Common
{
    public class LoadUrlRequestContent : LoadUrlBase
    {
        public byte[] Body { get; set; }
        public int Chunk { get; set; }
        public bool Complete { get; set; } = true;
    }
}

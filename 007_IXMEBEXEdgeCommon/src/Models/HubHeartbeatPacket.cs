/*
 * Wraps one MissingIxmebexValues object as the packet's only payload.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class HubHeartbeatPacket
    {
        public MissingIxmebexValues MissingIxmebexValues { get; set; }
    }
}

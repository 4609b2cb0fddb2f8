using System;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Models
{
    /// <summary>A heartbeat for the hub connection to send, and what to call with the hub's answer.</summary>
    public class EdgeHeartbeatPacketWrapper
    {
        public EdgeHeartbeatPacket Packet { get; set; }
        public Action<IxmebexHubConnection.HubSendResult> Callback { get; set; }
    }
}

/*
 * Empty message type signalling a hub disconnection; it carries no data.
 */
namespace IXMEBEX.Edge.Engine.Models
{
    public class IxmebexHubDisconnected
    {
        public IxmebexHubDisconnected()
        {
        }
    }
}

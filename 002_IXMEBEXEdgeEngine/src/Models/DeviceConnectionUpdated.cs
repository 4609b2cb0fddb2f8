/*
 * Carries the Device whose connection was updated, as an event message.
 */
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Models
{
    public class DeviceConnectionUpdated
    {
        public DeviceConnectionUpdated()
        {
        }

        public Device Device { get; set; }
    }
}

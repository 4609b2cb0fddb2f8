/*
 * Carries a Device as the payload of a removal message.
 */
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Models
{
    public class DeviceRemoved
    {
        public DeviceRemoved()
        {
        }

        public Device Device { get; set; }
    }
}

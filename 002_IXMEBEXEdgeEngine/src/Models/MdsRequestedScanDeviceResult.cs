/*
 * Carries the Device found by a requested scan as its result.
 */
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Models
{
    public class MdsRequestedScanDeviceResult
    {
        public MdsRequestedScanDeviceResult()
        {
        }

        public Device Device { get; set; }
    }
}

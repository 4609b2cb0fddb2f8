using IXMEBEX.Fallback.Onsite.Common.Models;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public partial class SnmpWrapperFactory
    {
        public IOnsiteSnmp CreateOnsiteSnmp(Models.SnmpDevice device)
        {
            if (device == null)
                return null;

            return new OnsiteSnmpWrapper(Snmp, device);
        }
    }
}

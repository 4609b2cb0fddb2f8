/*
 * Creates one LegacySnmpWrapper per device, all sharing the IAsyncSnmp given to the constructor,
 * and returns null when the device is null.
 */
using IXMEBEX.Fallback.PELRARIO.Common.Models;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public partial class SnmpWrapperFactory
    {
        public SnmpWrapperFactory(Communication.IAsyncSnmp snmp)
        {
            Snmp = snmp;
        }

        private Communication.IAsyncSnmp Snmp { get; }

        public ILegacySnmp CreateLegacySnmp(Models.SnmpDevice device)
        {
            if (device == null)
                return null;

            return new LegacySnmpWrapper(Snmp, device);
        }
    }
}

/*
 * Returns a new onsite scan runner with OnsiteNetworkScanEngine priority for instructions that
 * begin with "onsite;", and null for any other instruction.
 */
using IXMEBEX.Edge.Common.Scanning;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public class OnsiteScanFactory : IScanRunnerFactory
    {
        protected readonly Communication.IAsyncSnmp SnmpSocket;
        protected readonly SnmpWrapperFactory _onsiteSnmpWrapperFactory;

        public OnsiteScanFactory(Communication.IAsyncSnmp snmpSocket, SnmpWrapperFactory onsiteSnmpWrapperFactory)
        {
            SnmpSocket = snmpSocket;
            _onsiteSnmpWrapperFactory = onsiteSnmpWrapperFactory;
        }

        public IScanRunner TryParse(string scanInstruction)
        {
            // A case-sensitive prefix test; nothing after the prefix is read, and a null
            // instruction throws.
            if (!scanInstruction.StartsWith("onsite;"))
            {
                return null;
            }

            return new OnsiteScan(SnmpSocket, _onsiteSnmpWrapperFactory, Communication.SnmpQueuePriority.OnsiteNetworkScanEngine);
        }
    }
}

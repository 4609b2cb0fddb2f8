/*
 * Returns a new legacy scan runner for scan instructions that begin with "pelrario;", and null for
 * any other instruction.
 */
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public class Ixmebex4ScanFactory : IScanRunnerFactory
    {
        protected readonly IAsyncSnmp SnmpSocket;
        protected readonly SnmpWrapperFactory LegacysnmpWrapperFactory;

        public Ixmebex4ScanFactory(IAsyncSnmp snmpSocket, SnmpWrapperFactory legacySnmpWrapperFactory)
        {
            SnmpSocket = snmpSocket;
            LegacysnmpWrapperFactory = legacySnmpWrapperFactory;
        }

        public IScanRunner TryParse(string scanInstruction)
        {
            // A case-sensitive prefix test; the rest of the instruction is ignored, and a null
            // instruction throws.
            if (!scanInstruction.StartsWith("pelrario;"))
            {
                return null;
            }

            // Each match gets a fresh runner with the default LegacyNetworkScanEngine priority.
            return new Ixmebex4Scan(SnmpSocket, LegacysnmpWrapperFactory);
        }
    }
}

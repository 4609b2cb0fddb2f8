/*
 * Builds a locale scan at scan priority on the shared SNMP socket, but only for the exact,
 * case-sensitive instruction "snmplocale"; any other instruction yields null.
 */
namespace IXMEBEX.Edge.Engine.Scanning
{
    using IXMEBEX.Edge.Common.Scanning;
    using IXMEBEX.Edge.Engine.Communication;

    public class SnmpLocaleScanFactory : IScanRunnerFactory
    {
        protected readonly IAsyncSnmp SnmpSocket;

        public SnmpLocaleScanFactory(IAsyncSnmp snmpSocket)
        {
            this.SnmpSocket = snmpSocket;
        }

        public virtual IScanRunner TryParse(string scanInstruction)
        {
            if (!scanInstruction.Equals("snmplocale"))
            {
                return null;
            }

            return new SnmpLocaleScan(this.SnmpSocket, SnmpQueuePriority.Scan);
        }
    }
}

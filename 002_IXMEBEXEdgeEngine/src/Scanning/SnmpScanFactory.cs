/*
 * Turns instructions of the form "snmp;<oid>" into a single-OID scan: "snmp;1.3.6.1.2.1.1.1.0"
 * yields an SnmpScan for 1.3.6.1.2.1.1.1.0.
 */
namespace IXMEBEX.Edge.Engine.Scanning
{
    using System.Text.RegularExpressions;

    using IXMEBEX.Edge.Common.Scanning;
    using IXMEBEX.Edge.Engine.Communication;

    using Lextm.SharpSnmpLib;

    public class SnmpScanFactory : IScanRunnerFactory
    {
        protected readonly IAsyncSnmp SnmpSocket;

        public SnmpScanFactory(IAsyncSnmp snmpSocket)
        {
            this.SnmpSocket = snmpSocket;
        }

        /// <summary>
        /// The OID needs at least two numeric arcs. The pattern is unanchored and case-insensitive,
        /// so any text after the OID is ignored.
        /// </summary>
        private static readonly Regex ParseRegex = new Regex(@"snmp;(?<oid>\d+(?:\.\d+)+)", RegexOptions.IgnoreCase);

        public virtual IScanRunner TryParse(string scanInstruction)
        {
            var match = ParseRegex.Match(scanInstruction);
            if (!match.Success)
            {
                return null;
            }

            return new SnmpScan(this.SnmpSocket, new ObjectIdentifier(match.Groups["oid"].Value), SnmpQueuePriority.Scan);
        }
    }
}

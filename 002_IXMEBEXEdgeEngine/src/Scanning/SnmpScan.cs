/*
 * Reads one fixed OID from a device and reports its value as a single ScannedData whose Id is the
 * OID the device answered with. A failed request surfaces as a faulted task rather than as an
 * empty result.
 */
namespace IXMEBEX.Edge.Engine.Scanning
{
    using System.Collections.Generic;
    using System.Threading;
    using System.Threading.Tasks;

    using IXMEBEX.Edge.Common.Models;
    using IXMEBEX.Edge.Engine.Communication;
    using IXMEBEX.Edge.Engine.Models;

    using Lextm.SharpSnmpLib;

    public class SnmpScan : SnmpBaseScan
    {
        public SnmpScan(IAsyncSnmp snmpSocket, ObjectIdentifier oid, SnmpQueuePriority priority = SnmpQueuePriority.Scan)
            : base(snmpSocket, priority)
        {
            this.Oid = oid;
        }

        public ObjectIdentifier Oid { get; }

        protected override Task<IEnumerable<ScannedData>> Execute(SnmpDevice device, CancellationToken cancellationToken)
        {
            return this.SnmpSocket.Get(device.SnmpEndpoint, this.Oid, this.Priority).Received.ContinueWith<IEnumerable<ScannedData>>(
                r =>
                    {
                        // A faulted request rethrows its AggregateException, and an
                        // SnmpErrorResult rethrows its stored exception, so in both cases the
                        // returned task faults instead of producing data.
                        if (r.IsFaulted)
                        {
                            throw r.Exception;
                        }

                        if (r.Result is SnmpErrorResult)
                        {
                            throw ((SnmpErrorResult)r.Result).Exception;
                        }

                        return new[] { new ScannedData { Data = r.Result.Result, DataType = r.Result.ResultType.ToString(), Id = r.Result.ResponseOid?.ToString() } };
                    });
        }
    }
}

/*
 * Holds the outcome of one SNMP request: the target, the OIDs, the request and value types, and
 * the value itself, with failures carried as SnmpErrorResult.
 */
using System;
using IXMEBEX.Edge.Common.Communication;
using Lextm.SharpSnmpLib;
using Lextm.SharpSnmpLib.Messaging;

namespace IXMEBEX.Edge.Engine.Communication
{
    public class SnmpErrorResult : SnmpResult
    {
        public Exception Exception { get; set; }

    }
    public class SnmpResult<T> : SnmpResult
    {
        public T TypedResult { get; set; }

        /// <summary>
        /// Result reads the typed value, so callers can use either view without casting.
        /// </summary>
        public override object Result => TypedResult;
    }
    public abstract class SnmpResult
    {
        public SnmpEndpoint Target { get; set; }
        public ObjectIdentifier RequestedOid { get; set; }
        public ObjectIdentifier ResponseOid { get; set; }
        public string RequestType { get; set; }
        public SnmpType ResultType { get; set; }

        public virtual object Result { get; set; }
    }
}

using IXMEBEX.Edge.Common.Communication;
using Lextm.SharpSnmpLib;
using System;

namespace IXMEBEX.Edge.Engine.Communication
{
    public interface IAsyncSnmp
    {
        bool WaitAll(TimeSpan overallTimeout, bool logProgress = false);

        SnmpRequestResult Get(SnmpEndpoint target, ObjectIdentifier oid, SnmpQueuePriority priority);

        SnmpRequestResult GetNext(SnmpEndpoint target, ObjectIdentifier oid, SnmpQueuePriority priority);

        ISnmpStats GetStats();
    }
}

using System;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Engine.Communication
{
    public interface ISnmpStats
    {
        int Total { get; }

        int Sent { get; }

        int Queued { get; }

        TimeSpan Newest { get; }

        TimeSpan Oldest { get; }

        AsyncSnmp.SnmpStats ByPriority(SnmpQueuePriority priority);

        AsyncSnmp.SnmpStats ByPriority(params SnmpQueuePriority[] priority);

        Dictionary<SnmpQueuePriority, AsyncSnmp.SnmpStats> ByPriority(bool showEmpty = false);

        string ToString();
    }
}

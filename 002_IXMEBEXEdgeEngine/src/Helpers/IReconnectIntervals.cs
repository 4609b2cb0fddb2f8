using IXMEBEX.Edge.Common.Models;
using System;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public interface IReconnectIntervals
    {
        TimeSpan RandomMinimumInterval { get; }

        TimeSpan Next(DisconnectReasonCode? disconnectReason);

        void Reset();
    }
}

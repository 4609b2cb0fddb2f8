using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <summary>
    /// Delays between reconnection attempts: each failure waits a random time within the next, longer interval,
    /// staying at the last one until <see cref="Reset"/>.
    /// </summary>
    public class ReconnectIntervals : IReconnectIntervals
    {
        public static readonly IReadOnlyList<ReconnectInterval> DefaultIntervals = new[]
        {
            new ReconnectInterval(5, 15),
            new ReconnectInterval(15, 30),
            new ReconnectInterval(30, 60),
            new ReconnectInterval(60, 120),
            new ReconnectInterval(120, 300),
            new ReconnectInterval(300, 600),
        };

        private readonly Random _random = new Random();
        private readonly IReadOnlyList<ReconnectInterval> _intervals;
        private int _attempt;

        public ReconnectIntervals(IEnumerable<ReconnectInterval> intervals)
        {
            _intervals = intervals?.ToList() ?? DefaultIntervals;
        }

        public TimeSpan RandomMinimumInterval => _intervals[0].GetRandom(_random);

        public TimeSpan Next(DisconnectReasonCode? disconnectReason)
        {
            var interval = _intervals[Math.Min(_attempt, _intervals.Count - 1)];
            _attempt++;
            return interval.GetRandom(_random);
        }

        public void Reset() => _attempt = 0;
    }
}

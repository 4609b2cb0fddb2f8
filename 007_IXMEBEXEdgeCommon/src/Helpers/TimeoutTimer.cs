using System;
using System.Diagnostics;

namespace IXMEBEX.Edge.Common.Helpers
{
    /// <summary>Tells whether a timeout that started at construction has run out.</summary>
    public class TimeoutTimer : IDisposable
    {
        private readonly Stopwatch _stopwatch = Stopwatch.StartNew();

        public TimeoutTimer(TimeSpan timeout)
        {
            Timeout = timeout;
        }

        public TimeSpan Timeout { get; }

        public bool Expired => _stopwatch.Elapsed >= Timeout;

        public void Dispose() => _stopwatch.Stop();
    }
}

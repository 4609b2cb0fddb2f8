/*
 * Stores a reconnect delay range in whole seconds and picks random delays from it; a max below the
 * min is raised to the min.
 */
using System;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class ReconnectInterval
    {
        public ReconnectInterval(int minSeconds, int maxSeconds)
        {
            MinSeconds = minSeconds;
            MaxSeconds = Math.Max(minSeconds, maxSeconds);
        }

        public TimeSpan Min => TimeSpan.FromSeconds(MinSeconds);
        public TimeSpan Max => TimeSpan.FromSeconds(MaxSeconds);

        public int MinSeconds { get; }
        public int MaxSeconds { get; }

        public TimeSpan GetRandom(Random random)
        {
            // Random.Next excludes its upper bound, so bounds 5 and 10 give 5 to 9 seconds, and
            // equal bounds always give MinSeconds.
            return TimeSpan.FromSeconds(random.Next(MinSeconds, MaxSeconds));
        }

    }
}

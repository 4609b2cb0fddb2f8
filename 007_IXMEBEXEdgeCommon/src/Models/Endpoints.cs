/*
 * Generic array of hosts plus a repeat interval; the one-argument constructor defaults the
 * interval to 30 minutes.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class Endpoints<T>
    {
        public Endpoints() { }

        public Endpoints(T[] endpoints) : this(endpoints, TimeSpan.FromMinutes(30)) { }

        public Endpoints(T[] endpoints, TimeSpan interval)
        {
            Hosts = endpoints;
            Interval = interval;
        }

        public T[] Hosts { get; set; }

        public TimeSpan Interval { get; set; }

        public override string ToString()
        {
            // A null Hosts array prints as empty text before the interval part.
            return $"{Hosts?.Join(",")} (interval {Interval})";
        }
    }
}

/*
 * Pairs a non-blank shutdown reason with an expiry time, after which IsValid turns false and
 * ToString returns null instead of the reason.
 */
using System;

namespace IXMEBEX.Edge.Engine.Models
{
    public class ExpectedShutdownReason
    {
        /// <summary>
        /// Expiry is measured from the local clock, so a 5-minute span stays valid until now plus 5
        /// minutes.
        /// </summary>
        public ExpectedShutdownReason(string reason, TimeSpan expiry)
            : this(reason, DateTime.Now.Add(expiry))
        {
        }

        public ExpectedShutdownReason(string reason, DateTime expiry)
        {
            if (string.IsNullOrWhiteSpace(reason)) throw new ArgumentNullException(nameof(reason));

            Reason = reason;
            Expiry = expiry;
        }

        public string Reason { get; }
        public DateTime Expiry { get; }
        public bool IsValid => Expiry >= DateTime.Now && Reason != null;

        public override string ToString()
        {
            if (!IsValid)
                return null;

            return Reason;
        }
    }
}

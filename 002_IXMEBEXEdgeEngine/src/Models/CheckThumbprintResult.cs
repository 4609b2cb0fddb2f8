/*
 * Immutable result of a thumbprint check that pairs a status (Ok, Missing or Mismatch) with the
 * thumbprint actually read; two results are equal when both the status and the thumbprint match.
 */
using System;
using System.Collections.Generic;
using static IXMEBEX.Edge.Engine.Models.CheckThumbprintResult;

namespace IXMEBEX.Edge.Engine.Models
{
    public class CheckThumbprintResult : IEquatable<CheckThumbprintResult>
    {
        public CheckThumbprintResult(ThumbprintStatus status, string retrievedThumbprint)
        {
            Status = status;
            RetrievedThumbprint = retrievedThumbprint;
        }

        public string RetrievedThumbprint { get; }

        public ThumbprintStatus Status { get; }

        public override string ToString() => $"{this.Status} => {this.RetrievedThumbprint}";

        /// <summary>
        /// A null other compares its status as null, which gives false before other is
        /// dereferenced.
        /// </summary>
        public bool Equals(CheckThumbprintResult other) => (Status == other?.Status) &&
                                                           (RetrievedThumbprint == other.RetrievedThumbprint);

        public override int GetHashCode()
        {
            var hashCode = -579037105;
            // The default string comparer hashes a null thumbprint to zero, so results without a
            // thumbprint still hash.
            hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(RetrievedThumbprint);
            hashCode = hashCode * -1521134295 + Status.GetHashCode();
            return hashCode;
        }

        public enum ThumbprintStatus
        {
            Ok,
            Missing,
            Mismatch
        }
    }
}

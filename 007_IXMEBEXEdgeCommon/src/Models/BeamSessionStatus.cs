/*
 * Reports the state of one remote session, matched to its request by RequestId, with public and
 * target addresses and any error text.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class BeamSessionStatus
    {
        public string RequestId { get; set; }

        public BeamConnectionState State { get; set; }

        public Uri PublicUrl { get; set; }

        public Uri Target { get; set; }

        public string ErrorMessage { get; set; }
    }
}

/*
 * Pairs the hub URLs tried with the exception that a connection failure produced.
 */
using System;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Engine.Models
{
    public class IxmebexHubConnectionFailure
    {
        public IxmebexHubConnectionFailure()
        {
        }

        public IEnumerable<string> HubUrls { get; set; }

        public Exception Exception { get; set; }
    }
}

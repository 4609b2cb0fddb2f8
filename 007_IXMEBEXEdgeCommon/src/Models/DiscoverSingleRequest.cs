/*
 * Pairs one key or IP address with the scan instructions to run against it.
 */
using System.Collections.Generic;

namespace IXMEBEX.Edge.Common.Models
{
    public class DiscoverSingleRequest
    {
        public string KeyOrIPAddress { get; set; }

        public IEnumerable<ScanInstruction> ScanInstructions { get; set; }
    }
}

/*
 * Carries a one-off scan of a list of IP addresses, choosing MIB walk and web scan and a total
 * timeout for each; ToString renders the whole request as JSON.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Common.Models
{
    public class AdhocScanRequest
    {
        public string Context { get; set; }

        public IEnumerable<string> IPs { get; set; }

        public bool MibWalk { get; set; }

        public bool WebScan { get; set; }

        public int TotalMibwalkTimeout { get; set; } = 5;

        public int TotalWebScanTimeout { get; set; } = 15;


        public override string ToString()
        {
            return JsonConvert.SerializeObject(this);
        }
    }
}

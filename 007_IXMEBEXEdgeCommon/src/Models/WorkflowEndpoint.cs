/*
 * Pairs an endpoint Uri with an API key string. The constructor sets both, and both stay settable.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class WorkflowEndpoint
    {
        public WorkflowEndpoint(Uri url, string apiKey)
        {
            Url = url;
            ApiKey = apiKey;
        }

        public Uri Url { get; set; }

        public string ApiKey { get; set; }
    }
}

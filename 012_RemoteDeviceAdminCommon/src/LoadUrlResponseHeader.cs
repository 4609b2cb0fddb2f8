using System.Collections.Generic;
using System.Net;

namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Uses chunking to provide a response to a <see cref="LoadUrlRequest"/>.
    /// Roughly equivalent to <see cref="System.Net.Http.HttpResponseMessage"/>.
    /// </summary>
    public class LoadUrlResponseHeader: LoadUrlResponse
    {
        public Dictionary<string, string[]> Headers { get; set; }
        public HttpStatusCode StatusCode { get; set; }
        public string ReasonPhrase { get; set; }
    }
}

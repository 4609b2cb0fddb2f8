using System.Collections.Generic;
using System.Net.Http;

namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Represents a request that StackHeaven is asking the client to serve.
    /// Roughly equivalent to <see cref="HttpRequestMessage"/>.
    /// </summary>
    public class LoadUrlRequest: LoadUrlRequestContent
    {
        public string Path { get; set; }
        public HttpMethod Method { get; set; }
        public IDictionary<string, string[]> Headers { get; set; }
    }
}

/*
 * Builds a SignalR HubConnection for a URL, configured with the given tracing, JSON serializer,
 * proxy and cookie container, and returns it wrapped behind ISignalRHubConnectionWrapper.
 */
using System.IO;
using System.Net;
using IXMEBEX.Edge.Engine.Models;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class SignalRHubConnectionFactory : ISignalRHubConnectionFactory
    {
        public ISignalRHubConnectionWrapper Create(string url, TraceLevels traceLevel, TextWriter logger, JsonSerializer jsonSerializer, IWebProxy proxy, CookieContainer cookieContainer)
        {
            var hubConnection = new HubConnection(url)
            {
                TraceLevel = traceLevel,
                TraceWriter = logger,
                JsonSerializer = jsonSerializer,
                Proxy = proxy,
                CookieContainer = cookieContainer
            };

            return new SignalRHubConnectionWrapper(hubConnection);
        }
    }
}

using IXMEBEX.Edge.Engine.Models;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json;
using System.IO;
using System.Net;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public interface ISignalRHubConnectionFactory
    {
        ISignalRHubConnectionWrapper Create(string url, TraceLevels traceLevel, TextWriter logger, JsonSerializer jsonSerializer, IWebProxy proxy, CookieContainer cookieContainer);
    }
}

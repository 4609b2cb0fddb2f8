using Microsoft.AspNet.SignalR.Client;
using Microsoft.AspNet.SignalR.Client.Transports;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Models
{
    public interface ISignalRHubConnectionWrapper : IDisposable
    {
        string ConnectionId { get; }

        CookieContainer CookieContainer { get; set; }

        IDictionary<string, string> Headers { get; }

        Exception LastError { get; }

        ConnectionState State { get; }

        IClientTransport Transport { get; }

        TimeSpan TransportConnectTimeout { get; set; }

        string Url { get; }

        event Action Closed;
        event Action ConnectionSlow;
        event Action<Exception> Error;
        event Action<string> ReceivedData;
        event Action<StateChange> StateChanged;

        ISignalRHubProxyWrapper CreateHubProxy(string hubName);

        Task Start();

        Task Start(IClientTransport transport);

        void Stop(TimeSpan timeout);
    }
}

/*
 * Wraps a SignalR client HubConnection behind ISignalRHubConnectionWrapper, forwarding its events,
 * start and stop calls and state properties. Events are bridged once in the constructor, hub
 * proxies are wrapped on creation, and disposing the wrapper disposes the wrapped connection.
 */
using System;
using System.Net;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Client;
using Microsoft.AspNet.SignalR.Client.Transports;

namespace IXMEBEX.Edge.Engine.Models
{
    public class SignalRHubConnectionWrapper : ISignalRHubConnectionWrapper, IDisposable
    {
        private readonly HubConnection hubConnection;

        public SignalRHubConnectionWrapper(HubConnection hubConnection)
        {
            this.hubConnection = hubConnection;

            // Each handler re-raises through this wrapper's event with a null check, so a
            // connection event with no subscriber here is simply dropped; the handlers are never
            // detached.
            hubConnection.Received += (data) =>
            {
                ReceivedData?.Invoke(data);
            };
            hubConnection.Error += (ex) =>
            {
                Error?.Invoke(ex);
            };
            hubConnection.Closed += () =>
            {
                Closed?.Invoke();
            };
            hubConnection.StateChanged += (change) =>
            {
                StateChanged?.Invoke(change);
            };
            hubConnection.ConnectionSlow += () =>
            {
                ConnectionSlow?.Invoke();
            };
        }

        #region ISignalRHubConnectionWrapper properties

        public event Action<string> ReceivedData;
        public event Action<Exception> Error;
        public event Action Closed;
        public event Action<StateChange> StateChanged;
        public event Action ConnectionSlow;

        #endregion ISignalRHubConnectionWrapper properties

        #region ISignalRHubConnectionWrapper methods

        public Task Start() => hubConnection.Start();
        public Task Start(IClientTransport transport) => hubConnection.Start(transport);
        public void Stop(TimeSpan timeout) => hubConnection.Stop(timeout);
        /// <summary>
        /// Each call returns a new wrapper object around whatever proxy the connection gives for
        /// that hub name.
        /// </summary>
        public ISignalRHubProxyWrapper CreateHubProxy(string hubName) => new SignalRHubProxyWrapper(hubConnection.CreateHubProxy(hubName));

        #endregion ISignalRHubConnectionWrapper methods

        public Exception LastError => hubConnection.LastError;
        /// <summary>
        /// The setters write straight through, so changes apply to the wrapped connection directly.
        /// </summary>
        public TimeSpan TransportConnectTimeout { get => hubConnection.TransportConnectTimeout; set => hubConnection.TransportConnectTimeout = value; }
        public string ConnectionId => hubConnection.ConnectionId;
        public string Url => hubConnection.Url;
        public ConnectionState State => hubConnection.State;
        public IClientTransport Transport => hubConnection.Transport;
        public IDictionary<string, string> Headers => hubConnection.Headers;
        public CookieContainer CookieContainer { get => hubConnection.CookieContainer; set => hubConnection.CookieContainer = value; }

        /// <summary>
        /// Disposing here disposes the wrapped connection itself, so the wrapper owns it.
        /// </summary>
        public void Dispose() => hubConnection.Dispose();
    }
}

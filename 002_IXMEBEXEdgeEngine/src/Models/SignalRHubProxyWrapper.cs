/*
 * Thin adapter that puts the SignalR IHubProxy behind ISignalRHubProxyWrapper. Each method
 * forwards its call to the wrapped proxy unchanged, including the method name and arguments for
 * invocations and the handler for event subscriptions.
 */
using Microsoft.AspNet.SignalR.Client;
using System;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Models
{
    public class SignalRHubProxyWrapper : ISignalRHubProxyWrapper
    {
        private readonly IHubProxy hubProxy;

        public SignalRHubProxyWrapper(IHubProxy hubProxy)
        {
            this.hubProxy = hubProxy;
        }

        public Task Invoke(string method, params object[] args)
        {
            // The arguments array is passed to the proxy's params parameter as it is, not wrapped
            // in another array.
            return hubProxy.Invoke(method, args);
        }

        public IDisposable On(string eventName, Action onData)
        {
            // Disposing the returned subscription removes this handler from the hub event.
            return hubProxy.On(eventName, onData);
        }

        public IDisposable On<T>(string eventName, Action<T> onData)
        {
            return hubProxy.On(eventName, onData);
        }

        public IDisposable On<T1, T2>(string eventName, Action<T1, T2> onData)
        {
            return hubProxy.On(eventName, onData);
        }
    }
}

using System;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Models
{
    public interface ISignalRHubProxyWrapper
    {
        IDisposable On(string eventName, Action onData);

        IDisposable On<T>(string eventName, Action<T> onData);

        IDisposable On<T1, T2>(string eventName, Action<T1, T2> onData);

        Task Invoke(string method, params object[] args);
    }
}

using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using System.Net;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public interface IIxmebexHubConnectionFactory
    {
        IIxmebexHubConnection Create(IIxmebexConfig config, IxmebexHostInfo hostInfo, IWebProxy proxy, IXMEBEX.Edge.Common.Helpers.MessageBus bus, ISignalRHubConnectionFactory signalRHubConnectionFactory);
    }
}

using System.Net;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class IxmebexHubConnectionFactory : IIxmebexHubConnectionFactory
    {
        public IIxmebexHubConnection Create(IIxmebexConfig config, IxmebexHostInfo hostInfo, IWebProxy proxy, MessageBus bus, ISignalRHubConnectionFactory signalRHubConnectionFactory)
        {
            return new IxmebexHubConnection(config, hostInfo, proxy, bus, signalRHubConnectionFactory);
        }
    }
}

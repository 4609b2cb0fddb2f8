/*
 * Converts between the engine's TransportMethod choice and SignalR client transports. Start picks
 * a concrete transport for a hub connection wrapper, and TransportMethod reads back which
 * transport a connection is actually using.
 */
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Models;
using Microsoft.AspNet.SignalR.Client.Transports;

namespace IXMEBEX.Edge.Engine.Helpers
{
    internal static class SignalRExtensions
    {
        /// <summary>
        /// Any value not listed falls back to the parameterless Start, which leaves transport
        /// choice to the SignalR client.
        /// </summary>
        public static Task Start(this ISignalRHubConnectionWrapper connection, IxmebexHubConnection.TransportMethod transportMethod)
        {
            switch (transportMethod)
            {
                case IxmebexHubConnection.TransportMethod.LongPolling:
                    return connection.Start(new LongPollingTransport());
                case IxmebexHubConnection.TransportMethod.ServerSentEvents:
                    return connection.Start(new ServerSentEventsTransport());
                case IxmebexHubConnection.TransportMethod.WebSocket:
                    return connection.Start(new WebSocketTransport());
                default:
                    return connection.Start();
            }
        }

        public static IxmebexHubConnection.TransportMethod? TransportMethod(this ISignalRHubConnectionWrapper connection)
        {
            // Matches the transport's reported name case-insensitively. Note that the WebSocket
            // transport reports "websockets" in the plural. Any other name gives null.
            switch (connection.Transport.Name.ToLowerInvariant())
            {
                case "longpolling":
                    return IxmebexHubConnection.TransportMethod.LongPolling;

                case "serversentevents":
                    return IxmebexHubConnection.TransportMethod.ServerSentEvents;

                case "websockets":
                    return IxmebexHubConnection.TransportMethod.WebSocket;

                default:
                    return null;
            }
        }
    }
}

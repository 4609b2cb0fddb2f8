using System;
using System.IO;

namespace RemoteDeviceAdmin.Client
{
    public class BeamClientOptions
    {
        /// <summary>
        /// The relay server's base address (its SignalR endpoint is {Server}signalr).
        /// </summary>
        public Uri Server { get; set; }

        /// <summary>
        /// Receives the SignalR connection's trace, if set.
        /// </summary>
        public TextWriter SignalrTraceWriter { get; set; }
    }
}

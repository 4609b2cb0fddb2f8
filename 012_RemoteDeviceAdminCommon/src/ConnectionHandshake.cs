namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Message issued by client and expected by StackHeaven after the initial WebSocket connection
    /// is created. Tells StackHeaven what backend the service should connect to and information to
    /// be provided to a user about the session.
    /// </summary>
    public class ConnectionHandshake
    {
        public string EdgeId { get; set; }

        /// <summary>
        /// The name of the device that is running the client that is connecting to StackHeaven.
        /// </summary>
        public string Hostname { get; set; }

        /// <summary>
        /// The name of the service that StackHeaven should connect to (e.g. "Default").
        /// </summary>
        public string Target { get; set; }

        public bool SupportsStringId { get; set; }

        public bool SupportsChunkedRequests { get; set; }

        public override string ToString() =>
            string.Join(";", $"EdgeId={EdgeId}", $"Hostname={Hostname}", $"Target={Target}");
    }
}

namespace RemoteDeviceAdmin.Common
{
    public static class Constants
    {
        /// <summary>
        /// The maximum time to wait for an HTTP operation (such as reading the
        /// response header or receiving an ACK).
        /// </summary>
        public const int DefaultHttpConnectionTimeout = 60;

        public const string SecurityTokenKey = "_RDA_ST";

        public const string ServerIdentifierKey = "_PFC_SRV";

        /// <summary>
        /// Used to ensure that the WebSocket stream does not attempt to write excessively large
        /// messages. The SocketClient always writes in multiples of this value
        /// (or lower when the body size approaches zero).
        /// </summary>
        public const int MaxBytesPerMessage = 0x2800;

        /// <summary>
        /// Maximum time to wait for an ACK to a message within a chunked transfer.
        /// </summary>
        public const int MaxAckTimeout = 4000;
    }
}

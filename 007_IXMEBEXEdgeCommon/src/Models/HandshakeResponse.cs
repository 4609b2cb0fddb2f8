/*
 * Reply to a handshake whose Successful flag is computed rather than stored.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class HandshakeResponse
    {
        public string HubVersion { get; set; }
        public string ErrorMessage { get; set; }
        public string SharedKey { get; set; }
        public Uri ConfigUrl { get; set; }
        public DisconnectReasonCode? DisconnectReason { get; set; }
        /// <summary>
        /// True only with no DisconnectReason and an ErrorMessage that is null, empty or
        /// whitespace.
        /// </summary>
        public bool Successful => !DisconnectReason.HasValue && string.IsNullOrWhiteSpace(ErrorMessage);
    }
}

/*
 * Immutable request to reconnect to the server, giving a disconnect reason code and a message to
 * log.
 */
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Models
{
    public class ReconnectToServerRequest
    {
        public ReconnectToServerRequest(DisconnectReasonCode reasonCode, string logMessage)
        {
            ReasonCode = reasonCode;
            LogMessage = logMessage;
        }
        public DisconnectReasonCode ReasonCode { get; }
        public string LogMessage { get; }
    }
}

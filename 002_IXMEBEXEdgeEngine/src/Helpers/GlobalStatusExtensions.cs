/*
 * Writes readable activation and connection text into a GlobalStatus object. Activation is judged
 * from the disconnect reason and from which credentials the configuration holds. Connection text
 * is built from the hub connection's state, base URL and last state change, and the hub's URL,
 * config URL and server version are copied alongside it.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.Helpers
{
    using IXMEBEX.Edge.Common.Models;

    internal static class GlobalStatusExtensions
    {
        internal const string activationStatus_Unrecognized = "Unrecognized";
        internal const string activationStatus_Activated = "Activated";
        internal const string activationStatus_NotActivated = "Not activated";
        internal const string activationStatus_NotActivatedNoPin = "Not activated, no PIN";
        internal static void UpdateActivationStatus( this GlobalStatus globalStatus, IIxmebexConfig currentConfig, DisconnectReasonCode? disconnectReasonCode = null )
        {
            // A NotAuthorized disconnect overrides the configuration check, so even a
            // configuration holding a shared key shows Unrecognized.
            if( disconnectReasonCode.HasValue && disconnectReasonCode == DisconnectReasonCode.NotAuthorized) {
                globalStatus.Activation = activationStatus_Unrecognized;
                return;
            }

            // A non-blank shared key wins over a PIN; with neither, the status says no PIN is
            // present.
            globalStatus.Activation = !currentConfig.SharedKey.IsNullOrWhiteSpace() ? activationStatus_Activated
                                    : !currentConfig.Pin.IsNullOrWhiteSpace()       ? activationStatus_NotActivated
                                    :                                                 activationStatus_NotActivatedNoPin;
        }

        internal const string connectionStatus_NotConnected = "Not Connected";
        internal const string connectionStatus_Connected = "Connected";
        internal const string connectionStatus_Disconnected = "Disconnected";
        internal static void UpdateConnectionStatus( this GlobalStatus globalStatus, IIxmebexHubConnection ixmebexHubConnection, string additionalInfo = null )
        {
            // Connection State
            var connection = ixmebexHubConnection == null ? connectionStatus_NotConnected
                           : (ixmebexHubConnection.ConnectionState == Microsoft.AspNet.SignalR.Client.ConnectionState.Connected) ? $"{connectionStatus_Connected} to {ixmebexHubConnection.Url.Base} since {ixmebexHubConnection.LastConnectionStateChange}"
                           :                                                                                                    $"{connectionStatus_Disconnected} from {ixmebexHubConnection.Url.Base} since {ixmebexHubConnection.LastConnectionStateChange}";
            // Extra info is appended after a semicolon in every state, including Not Connected.
            if (!additionalInfo.IsNullOrWhiteSpace())
                connection += $"; {additionalInfo}";

            globalStatus.Connection       = connection;
            // With no hub connection these three fields are set to null rather than keeping values
            // from an earlier update.
            globalStatus.ServerUrl        = ixmebexHubConnection?.Url;
            globalStatus.ServerConfigUrl  = ixmebexHubConnection?.ServerConfigUrl;
            globalStatus.ServerVersion    = ixmebexHubConnection?.ServerVersion;
        }
    }
}

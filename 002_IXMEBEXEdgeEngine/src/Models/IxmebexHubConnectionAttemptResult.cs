/*
 * Records the outcome of one hub connection attempt, built from a connection, a failure message or
 * an exception. Successful holds only when no disconnect reason is set and the failure text is
 * blank, and only failures yield a reconnect delay.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using static IXMEBEX.Edge.Engine.IxmebexHubConnection;
using IXMEBEX.Edge.Engine.Helpers;
using System;

namespace IXMEBEX.Edge.Engine.Models
{
    public class IxmebexHubConnectionAttemptResult
    {
        public IxmebexHubConnectionAttemptResult(string failureMessage)
        {
            FailureMessages = failureMessage;
        }

        public IxmebexHubConnectionAttemptResult(IIxmebexHubConnection connection)
        {
            Connection = connection;
        }

        public IxmebexHubConnectionAttemptResult(Exception fromException)
        {
            Connection = null;

            // Only a HubConnectionException supplies a disconnect reason; other exceptions count
            // as failures only if GetMessages returns non-blank text.
            FailureMessages = fromException.GetMessages();
            if (fromException is HubConnectionException exception)
            {
                DisconnectReason = exception.DisconnectReason;
            }
        }

        public IIxmebexHubConnection Connection { get; }
        public DisconnectReasonCode? DisconnectReason { get; }
        public string FailureMessages { get; }
        public bool Successful => !DisconnectReason.HasValue && string.IsNullOrWhiteSpace(FailureMessages);

        public TimeSpan? GetReconnectInterval(IReconnectIntervals intervals) => Successful ? null : (TimeSpan?)intervals.Next(DisconnectReason.GetValueOrDefault());
    }
}

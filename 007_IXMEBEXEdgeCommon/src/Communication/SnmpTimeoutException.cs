/*
 * Signals a timed-out request with the same detailed and endpoint-only texts as the privacy
 * variant, and offers a helper that renders a request message in short form.
 */
using System;
using System.Linq;
using Lextm.SharpSnmpLib;
using Lextm.SharpSnmpLib.Messaging;

namespace IXMEBEX.Edge.Common.Communication
{
    public class SnmpTimeoutException : SnmpException
    {
        public SnmpTimeoutException(SnmpEndpoint endPoint, string requestType, ObjectIdentifier requestedOid, System.TimeSpan timeout) : base($"Communication timed out to {endPoint} ({requestType} {requestedOid}) after {timeout.TotalSeconds}s", $"Communication timed out to {endPoint}")
        {
        }

        /// <summary>
        /// Only a get or get-next request with at least one variable gets the short form "GET oid;
        /// seqId n" or "GETNEXT oid; seqId n", chosen by class name; any other message, or one with
        /// no variables, falls back to its own ToString.
        /// </summary>
        public static string SnmpMessageString(ISnmpMessage message)
        {
            var currentVariable = message.Variables()?.FirstOrDefault()?.Id;
            if (currentVariable != null)
            {
                switch (message.GetType().Name)
                {
                    case "GetRequestMessage":
                        return $"GET {currentVariable.ToStringTrimmed()}; seqId {message.RequestId()}";
                    case "GetNextRequestMessage":
                        return $"GETNEXT {currentVariable.ToStringTrimmed()}; seqId {message.RequestId()}";
                }
            }
            return message.ToString();
        }
    }
}

/*
 * Reports a request that failed on privacy settings or timed out, passing a detailed text with
 * request type, identifier and seconds, plus a shorter endpoint-only text.
 */
using Lextm.SharpSnmpLib;

namespace IXMEBEX.Edge.Common.Communication
{
    public class SnmpPrivacyTimeoutException : SnmpException
    {
        public SnmpPrivacyTimeoutException(SnmpEndpoint endPoint, string requestType, ObjectIdentifier requestedOid, System.TimeSpan timeout) : base($"Privacy settings error or timed out to {endPoint} ({requestType} {requestedOid}) after {timeout.TotalSeconds}s", $"Privacy settings error or timed out to {endPoint}")
        {
        }
    }
}

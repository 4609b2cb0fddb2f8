/*
 * Carries a MalformedMessage alongside caller-supplied text, so handlers can inspect the message
 * that could not be parsed.
 */
using Lextm.SharpSnmpLib.Messaging;

namespace IXMEBEX.Edge.Common.Communication
{
    public class SnmpMalformedException : SnmpException
    {
        public SnmpMalformedException(string message, MalformedMessage malformedSnmpMessage) : base(message)
        {
            MalformedSnmpMessage = malformedSnmpMessage;
        }

        public MalformedMessage MalformedSnmpMessage { get; }
    }
}

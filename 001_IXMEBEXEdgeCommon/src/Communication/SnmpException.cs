/*
 * Carries SNMP communication failures with a ServerMessage alongside the exception message. The
 * message-only constructor copies the message into ServerMessage, while the other two constructors
 * take it as a separate argument.
 */
using System;

namespace IXMEBEX.Edge.Common.Communication
{
    /// <summary>
    /// Exceptions based specifically on SNMP communication errors.
    /// </summary>
    public class SnmpException : Exception
    {
        public string ServerMessage { get; set; }

        public SnmpException(string message, string serverMessage)
            : base(message)
        {
            ServerMessage = serverMessage;
        }

        public SnmpException(string message)
            : this(message, message)
        {
        }

        public SnmpException(string message, string data, Exception innerException)
            : base(message, innerException)
        {
            ServerMessage = data;
        }
    }
}

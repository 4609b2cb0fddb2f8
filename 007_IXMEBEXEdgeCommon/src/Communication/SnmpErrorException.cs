/*
 * Raises an SNMP error status as an exception whose message is the error code's name, keeping the
 * code and the message that carried it.
 */
using Lextm.SharpSnmpLib;
using Lextm.SharpSnmpLib.Messaging;

namespace IXMEBEX.Edge.Common.Communication
{
    public class SnmpErrorException : SnmpException
    {
        public SnmpErrorException(ErrorCode errorCode, ISnmpMessage snmpMessage)
            : base(errorCode.ToString())
        {
            SnmpMessage = snmpMessage;
            ErrorCode = errorCode;
        }

        public ErrorCode ErrorCode { get; set; }
        public ISnmpMessage SnmpMessage { get; }
    }
}

/*
 * Turns SharpSnmpLib values and messages into plain .NET values and short log strings.
 * ToNativeType maps each SNMP data type to a CLR value, SnmpMessageString summarises GET and
 * GETNEXT requests by their first OID, and GetAuthString names the security level of a message.
 */
using System.Linq;
using IXMEBEX.Edge.Common;
using Lextm.SharpSnmpLib;
using Lextm.SharpSnmpLib.Messaging;

namespace IXMEBEX.Edge.Engine.Communication
{
    public static class SnmpDataExtensions
    {
        public static object ToNativeType(this ISnmpData src)
        {
            if (src == null)
                return null;
            // Counters, gauges and time ticks become uint or ulong and integers become int; an
            // SNMP Null and a null input both give null, so callers cannot tell them apart.
            switch (src)
            {
                case OctetString octetString:
                    return octetString.ToString();
                case Integer32 integer32:
                    return integer32.ToInt32();
                case Counter32 counter32:
                    return counter32.ToUInt32();
                case Counter64 counter64:
                    return counter64.ToUInt64();
                case Gauge32 gauge32:
                    return gauge32.ToUInt32();
                case IP ip:
                    return ip.ToIPAddress();
                case TimeTicks timeTicks:
                    return timeTicks.ToUInt32();
                case ObjectIdentifier objectIdentifier:
                    return objectIdentifier;
                case Null _:
                    return null;

                // A type not listed yields its class name in brackets instead of a value.
                default:
                    return $"[{src.GetType().Name}]";
            }
        }

        public static string SnmpMessageString(this ISnmpMessage message)
        {
            var oid = message.Variables()?.FirstOrDefault()?.Id;
            if (oid != null)
            {
                // Matched by class name, so only these two request types get the compact form;
                // every other message, or one with no variables, falls back to ToString.
                switch (message.GetType().Name)
                {
                    case "GetRequestMessage":
                        return $"GET {oid.ToStringTrimmed()}; seqId {message.RequestId()}";
                    case "GetNextRequestMessage":
                        return $"GETNEXT {oid.ToStringTrimmed()}; seqId {message.RequestId()}";
                }
            }
            return message.ToString();
        }

        public static string GetAuthString(this ISnmpMessage message)
        {
            // For v3, authentication is checked before privacy, so a level without the
            // authentication flag reads NoAuthNoPriv even if privacy is set; other versions return
            // the enum name.
            if (message.Version == VersionCode.V3)
            {
                if ((message.Header.SecurityLevel & SecurityLevel.Authentication) <= 0)
                    return "NoAuthNoPriv";
                if ((message.Header.SecurityLevel & SecurityLevel.Privacy) <= 0)
                    return "AuthNoPriv";
                return "AuthPriv";
            }
            return message.Version.ToString();
        }
    }
}

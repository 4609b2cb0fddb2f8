/*
 * Base for SNMP targets that pairs an IP endpoint with its SNMP settings, picks the concrete
 * subclass from the configured version, and leaves building get and get-next request messages to
 * that subclass.
 */
using System.Net;
using Lextm.SharpSnmpLib.Messaging;
using System;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Common.Communication
{
    public abstract class SnmpEndpoint
    {
        /// <summary>
        /// Standard SNMP agent port, used by the overload that takes only an address.
        /// </summary>
        public const ushort DefaultPort = 161;

        protected SnmpEndpoint(IPEndPoint target, ISnmpProperties snmpProperties)
        {
            Target = target;
            SnmpProperties = snmpProperties;
        }

        public IPEndPoint Target { get; protected set; }
        public ISnmpProperties SnmpProperties { get; }
        public SnmpVersion SnmpVersion => SnmpProperties.Version;
        public virtual ISnmpMessage LastMessageReceived { get; set; }

        public static SnmpEndpoint CreateFromProperties(IPAddress ipAddress, ISnmpProperties properties)
        {
            return CreateFromProperties(new IPEndPoint(ipAddress, DefaultPort), properties);
        }

        public static SnmpEndpoint CreateFromProperties(IPEndPoint endpoint, ISnmpProperties properties)
        {
            // V1 and V2C share one endpoint type and V3 has its own; any other version value
            // throws NotImplementedException.
            switch (properties.Version)
            {
                case SnmpVersion.V1:
                case SnmpVersion.V2C:
                    return new SnmpV1Endpoint(endpoint, properties);
                case SnmpVersion.V3:
                    return new SnmpV3Endpoint(endpoint, properties);
                default:
                    throw new NotImplementedException($"Unsupported version: {properties.Version}");
            }
        }

        /// <summary>
        /// Example: an endpoint on port 161 with version V2C renders as the address followed by
        /// ":161:V2C"; the timeout exceptions embed this text in their messages.
        /// </summary>
        public override string ToString() => $"{Target.Address}:{Target.Port}:{SnmpVersion}";

        public abstract ISnmpMessage GenerateGet(Lextm.SharpSnmpLib.ObjectIdentifier oid);

        public abstract ISnmpMessage GenerateGetNext(Lextm.SharpSnmpLib.ObjectIdentifier oid);
    }
}

using IXMEBEX.Edge.Common.Models;
using Lextm.SharpSnmpLib;
using Lextm.SharpSnmpLib.Messaging;
using System.Net;

namespace IXMEBEX.Edge.Common.Communication
{
    /// <summary>An SNMP v1 or v2c target: requests carry the community.</summary>
    public class SnmpV1Endpoint : SnmpEndpoint
    {
        public SnmpV1Endpoint(IPEndPoint target, ISnmpProperties snmpProperties) : base(target, snmpProperties)
        {
        }

        private VersionCode VersionCode => SnmpVersion == SnmpVersion.V1 ? VersionCode.V1 : VersionCode.V2;

        public override ISnmpMessage GenerateGet(ObjectIdentifier oid) =>
            new GetRequestMessage(Messenger.NextRequestId, VersionCode, new OctetString(SnmpProperties.V1Community), new[] { new Variable(oid) });

        public override ISnmpMessage GenerateGetNext(ObjectIdentifier oid) =>
            new GetNextRequestMessage(Messenger.NextRequestId, VersionCode, new OctetString(SnmpProperties.V1Community), new[] { new Variable(oid) });
    }
}

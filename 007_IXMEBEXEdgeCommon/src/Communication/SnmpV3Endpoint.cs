using IXMEBEX.Edge.Common.Models;
using Lextm.SharpSnmpLib;
using Lextm.SharpSnmpLib.Messaging;
using Lextm.SharpSnmpLib.Security;
using System.Net;

namespace IXMEBEX.Edge.Common.Communication
{
    /// <summary>An SNMP v3 (USM) target: requests carry the user's security and the last report received.</summary>
    public class SnmpV3Endpoint : SnmpEndpoint
    {
        public SnmpV3Endpoint(IPEndPoint target, ISnmpProperties snmpProperties) : base(target, snmpProperties)
        {
            var authMode = snmpProperties.AuthMode?.ToUpperInvariant();
            IAuthenticationProvider auth = authMode == "MD5"
                ? new MD5AuthenticationProvider(new OctetString(snmpProperties.AuthPassword))
                : authMode == "SHA1" || authMode == "SHA"
                    ? new SHA1AuthenticationProvider(new OctetString(snmpProperties.AuthPassword))
                    : (IAuthenticationProvider)DefaultAuthenticationProvider.Instance;
            Privacy = PrivMode == UsmPrivMode.DES ? new DESPrivacyProvider(new OctetString(snmpProperties.PrivPassword), auth)
                : PrivMode == UsmPrivMode.AES ? new AESPrivacyProvider(new OctetString(snmpProperties.PrivPassword), auth)
                : (IPrivacyProvider)new DefaultPrivacyProvider(auth);
            UserRegistry = new UserRegistry().Add(UserName, Privacy);
        }

        public string Username => SnmpProperties.Username;
        public string ContextName => SnmpProperties.ContextName;
        public string AuthMode => SnmpProperties.AuthMode ?? "NoAuth";
        public UsmPrivMode PrivMode => SnmpProperties.PrivMode;
        public IPrivacyProvider Privacy { get; }
        public UserRegistry UserRegistry { get; }
        private OctetString UserName => new OctetString(Username ?? string.Empty);

        public override ISnmpMessage GenerateGet(ObjectIdentifier oid) =>
            new GetRequestMessage(VersionCode.V3, Messenger.NextMessageId, Messenger.NextRequestId, UserName,
                new OctetString(ContextName ?? string.Empty), new[] { new Variable(oid) }, Privacy, Messenger.MaxMessageSize, LastMessageReceived);

        public override ISnmpMessage GenerateGetNext(ObjectIdentifier oid) =>
            new GetNextRequestMessage(VersionCode.V3, Messenger.NextMessageId, Messenger.NextRequestId, UserName,
                new OctetString(ContextName ?? string.Empty), new[] { new Variable(oid) }, Privacy, Messenger.MaxMessageSize, LastMessageReceived);
    }
}

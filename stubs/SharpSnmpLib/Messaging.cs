// Stand-in for Lextm.SharpSnmpLib (NuGet does not serve it): SNMP messages and their BER codec.
// v1 and v2c GetRequest, GetNextRequest, Response and Report messages are encoded and decoded for real
// (community-based, RFC 1157 / RFC 3416), and so are the v3 ones (RFC 3412 message format; the user-based
// security model of RFC 3414 / RFC 3826 is in Security.cs).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using Lextm.SharpSnmpLib.Security;

namespace Lextm.SharpSnmpLib
{
    /// <summary>A PDU: request id, error status / index and the variable bindings.</summary>
    public interface ISnmpPdu : ISnmpData
    {
        Integer32 RequestId { get; }
        Integer32 ErrorStatus { get; }
        Integer32 ErrorIndex { get; }
        IList<Variable> Variables { get; }
    }

    internal sealed class PduData : ISnmpPdu
    {
        public PduData(SnmpType type, int requestId, int errorStatus, int errorIndex, IEnumerable<Variable> variables)
        {
            TypeCode = type;
            RequestId = new Integer32(requestId);
            ErrorStatus = new Integer32(errorStatus);
            ErrorIndex = new Integer32(errorIndex);
            Variables = new ReadOnlyCollection<Variable>((variables ?? throw new ArgumentNullException(nameof(variables))).ToList());
        }

        public SnmpType TypeCode { get; }
        public Integer32 RequestId { get; }
        public Integer32 ErrorStatus { get; }
        public Integer32 ErrorIndex { get; }
        public IList<Variable> Variables { get; }

        public byte[] ToBytes() => Ber.Tlv((byte)TypeCode, new[]
        {
            RequestId.ToBytes(), ErrorStatus.ToBytes(), ErrorIndex.ToBytes(),
            Ber.Tlv((byte)SnmpType.Sequence, Variables.Select(v => Ber.Tlv((byte)SnmpType.Sequence, new[] { v.Id.ToBytes(), v.Data.ToBytes() })))
        });

        /// <summary>Decodes the content of a PDU laid out as request-id, error-status, error-index, varbind list.</summary>
        internal static PduData Decode(byte tag, BerReader content)
        {
            int requestId = content.Read<Integer32>().ToInt32();
            int errorStatus = content.Read<Integer32>().ToInt32();
            int errorIndex = content.Read<Integer32>().ToInt32();
            var list = content.ReadSequence();
            var variables = new List<Variable>();
            while (!list.AtEnd)
            {
                var binding = list.ReadSequence();
                variables.Add(new Variable(binding.Read<ObjectIdentifier>(), binding.ReadData()));
            }
            return new PduData((SnmpType)tag, requestId, errorStatus, errorIndex, variables);
        }
    }

    /// <summary>SNMPv3 message header (msgGlobalData); v1/v2c messages carry <see cref="Empty"/>.</summary>
    public sealed class Header
    {
        public static readonly Header Empty = new Header(0, SecurityLevel.None);
        public Header(int messageId, SecurityLevel securityLevel) : this(messageId, 0, securityLevel) { }
        internal Header(int messageId, int maxSize, SecurityLevel securityLevel)
        {
            MessageId = messageId; MaxSize = maxSize; SecurityLevel = securityLevel;
        }
        public int MessageId { get; }
        internal int MaxSize { get; }
        public SecurityLevel SecurityLevel { get; }
        public override string ToString() => $"msgId {MessageId}, {SecurityLevel}";
    }

    /// <summary>USM security parameters. For v1/v2c only <see cref="UserName"/> is set: it holds the community.</summary>
    public sealed class SecurityParameters
    {
        public SecurityParameters(OctetString engineId, Integer32 engineBoots, Integer32 engineTime, OctetString userName, OctetString privacyParameters)
        {
            EngineId = engineId; EngineBoots = engineBoots; EngineTime = engineTime; UserName = userName; PrivacyParameters = privacyParameters;
        }
        public static SecurityParameters Create(OctetString community) => new SecurityParameters(null, null, null, community, null);

        public OctetString EngineId { get; }
        public Integer32 EngineBoots { get; }
        public Integer32 EngineTime { get; }
        public OctetString UserName { get; }
        public OctetString PrivacyParameters { get; }
    }

    /// <summary>Scoped PDU: context engine id and name (v3 only) and the PDU.</summary>
    public sealed class Scope
    {
        public Scope(ISnmpPdu pdu) : this(null, null, pdu) { }
        public Scope(OctetString contextEngineId, OctetString contextName, ISnmpPdu pdu)
        {
            ContextEngineId = contextEngineId; ContextName = contextName; Pdu = pdu ?? throw new ArgumentNullException(nameof(pdu));
        }
        public OctetString ContextEngineId { get; }
        public OctetString ContextName { get; }
        public ISnmpPdu Pdu { get; }
    }
}

namespace Lextm.SharpSnmpLib.Messaging
{
    public enum ErrorCode
    {
        NoError = 0, TooBig = 1, NoSuchName = 2, BadValue = 3, ReadOnly = 4, GenError = 5,
        NoAccess = 6, WrongType = 7, WrongLength = 8, WrongEncoding = 9, WrongValue = 10, NoCreation = 11,
        InconsistentValue = 12, ResourceUnavailable = 13, CommitFailed = 14, UndoFailed = 15,
        AuthorizationError = 16, NotWritable = 17, InconsistentName = 18,
    }

    public interface ISnmpMessage
    {
        VersionCode Version { get; }
        Header Header { get; }
        SecurityParameters Parameters { get; }
        Scope Scope { get; }
        byte[] ToBytes();
    }

    public static class SnmpMessageExtension
    {
        public static int RequestId(this ISnmpMessage message) => message.Scope.Pdu.RequestId.ToInt32();
        public static IList<Variable> Variables(this ISnmpMessage message) => message.Scope.Pdu.Variables;
    }

    /// <summary>What the message classes share: their parts and their encoding, v1/v2c and v3.</summary>
    public abstract class SnmpMessageBase : ISnmpMessage
    {
        /// <summary>msgSecurityModel of the user-based security model.</summary>
        internal const int UserBasedSecurityModel = 3;

        /// <summary>v1 / v2c: the community travels in <see cref="SecurityParameters.UserName"/>.</summary>
        internal SnmpMessageBase(VersionCode version, OctetString community, ISnmpPdu pdu)
        {
            if (version != VersionCode.V1 && version != VersionCode.V2)
                throw new ArgumentException("Community-based messages are v1 or v2c; use the v3 constructor for v3", nameof(version));
            Version = version;
            Header = Header.Empty;
            Parameters = SecurityParameters.Create(community ?? throw new ArgumentNullException(nameof(community)));
            Scope = new Scope(pdu);
        }

        /// <summary>
        /// v3: header, USM parameters and scope. The authoritative engine's id, boots and time come from
        /// <paramref name="report"/> (the agent's last message); with none this is the discovery request of
        /// RFC 3414 4 (no user, no engine id, noAuthNoPriv, no variable bindings), which the agent answers with a report that gives them.
        /// </summary>
        internal SnmpMessageBase(VersionCode version, int messageId, OctetString userName, OctetString contextName, ISnmpPdu pdu,
                                 IPrivacyProvider privacy, int maxMessageSize, ISnmpMessage report)
        {
            if (version != VersionCode.V3) throw new ArgumentException("This constructor is for v3 messages", nameof(version));
            if (privacy == null) throw new ArgumentNullException(nameof(privacy));
            if (userName == null) throw new ArgumentNullException(nameof(userName));
            var engine = report?.Parameters;
            var level = SecurityLevel.Reportable;
            if (engine != null && !(privacy.AuthenticationProvider is DefaultAuthenticationProvider)) level |= SecurityLevel.Authentication;
            if (engine != null && !(privacy is DefaultPrivacyProvider)) level |= SecurityLevel.Privacy;
            Version = version;
            Header = new Header(messageId, maxMessageSize, level);
            Parameters = new SecurityParameters(engine?.EngineId ?? OctetString.Empty, engine?.EngineBoots ?? new Integer32(0),
                                                engine?.EngineTime ?? new Integer32(0), engine == null ? OctetString.Empty : userName,
                                                OctetString.Empty);
            Scope = new Scope(engine?.EngineId ?? OctetString.Empty, contextName ?? OctetString.Empty,
                              engine == null ? new PduData(pdu.TypeCode, pdu.RequestId.ToInt32(), 0, 0, new Variable[0]) : pdu);
            Privacy = privacy;
        }

        /// <summary>v3, as parsed: <paramref name="privacy"/> is the registered user's, or null.</summary>
        internal SnmpMessageBase(Header header, SecurityParameters parameters, Scope scope, IPrivacyProvider privacy)
        {
            Version = VersionCode.V3;
            Header = header; Parameters = parameters; Scope = scope; Privacy = privacy;
        }

        public VersionCode Version { get; }
        public Header Header { get; }
        public SecurityParameters Parameters { get; }
        public Scope Scope { get; }
        public IPrivacyProvider Privacy { get; }

        /// <summary>v1/v2c: SEQUENCE { version, community, PDU }. v3: see <see cref="EncodeV3"/>.</summary>
        public virtual byte[] ToBytes()
        {
            if (Version == VersionCode.V3) return EncodeV3();
            return Ber.Tlv((byte)SnmpType.Sequence, new[]
            {
                new Integer32((int)Version).ToBytes(), Parameters.UserName.ToBytes(), Scope.Pdu.ToBytes()
            });
        }

        /// <summary>
        /// RFC 3412 6: SEQUENCE { version 3, SEQUENCE { msgID, msgMaxSize, msgFlags, msgSecurityModel }, OCTET STRING
        /// (USM parameters), scoped PDU or its encryption }. With authentication the digest is computed over the whole
        /// message with a zeroed digest field, then put in its place (RFC 3414 3.1 step 8).
        /// </summary>
        private byte[] EncodeV3()
        {
            var level = Header.SecurityLevel;
            var p = Parameters;
            var data = Ber.Tlv((byte)SnmpType.Sequence, new[] { Scope.ContextEngineId.ToBytes(), Scope.ContextName.ToBytes(), Scope.Pdu.ToBytes() });
            var salt = new byte[0];
            if ((level & SecurityLevel.Privacy) != 0)
                data = new OctetString(((PassphrasePrivacyProvider)Privacy).Encrypt(data, p.EngineId.GetRaw(), p.EngineBoots.ToInt32(), p.EngineTime.ToInt32(), out salt)).ToBytes();

            byte[] Encode(byte[] digest) => Ber.Tlv((byte)SnmpType.Sequence, new[]
            {
                new Integer32((int)Version).ToBytes(),
                Ber.Tlv((byte)SnmpType.Sequence, new[]
                {
                    new Integer32(Header.MessageId).ToBytes(), new Integer32(Header.MaxSize).ToBytes(),
                    new OctetString(new[] { (byte)level }).ToBytes(), new Integer32(UserBasedSecurityModel).ToBytes()
                }),
                new OctetString(Ber.Tlv((byte)SnmpType.Sequence, new[]
                {
                    p.EngineId.ToBytes(), p.EngineBoots.ToBytes(), p.EngineTime.ToBytes(), p.UserName.ToBytes(),
                    new OctetString(digest).ToBytes(), new OctetString(salt).ToBytes()
                })).ToBytes(),
                data
            });

            if ((level & SecurityLevel.Authentication) == 0) return Encode(new byte[0]);
            var auth = (PassphraseAuthenticationProvider)Privacy.AuthenticationProvider;
            return Encode(auth.Digest(p.EngineId.GetRaw(), Encode(new byte[PassphraseAuthenticationProvider.DigestLength])));
        }

        public override string ToString()
        {
            var pdu = Scope.Pdu;
            var who = Version == VersionCode.V3 ? $"user {Parameters.UserName}" : $"community {Parameters.UserName}";
            var error = pdu.ErrorStatus.ToInt32() != 0 ? $"; error {(ErrorCode)pdu.ErrorStatus.ToInt32()} at {pdu.ErrorIndex}" : "";
            return $"{GetType().Name} {Version} {who}; request id {pdu.RequestId}{error}; {pdu.Variables.Count} variable(s)"
                   + string.Concat(pdu.Variables.Select(v => $"; {v}"));
        }
    }

    public sealed class GetRequestMessage : SnmpMessageBase
    {
        public GetRequestMessage(int requestId, VersionCode version, OctetString community, IList<Variable> variables)
            : base(version, community, new PduData(SnmpType.GetRequestPdu, requestId, 0, 0, variables)) { }

        /// <summary>v3 form; <paramref name="report"/> is the agent's last message (null: engine discovery).</summary>
        public GetRequestMessage(VersionCode version, int messageId, int requestId, OctetString userName, OctetString contextName,
                                 IList<Variable> variables, IPrivacyProvider privacy, int maxMessageSize, ISnmpMessage report)
            : base(version, messageId, userName, contextName, new PduData(SnmpType.GetRequestPdu, requestId, 0, 0, variables),
                   privacy, maxMessageSize, report) { }

        internal GetRequestMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }
        internal GetRequestMessage(Header header, SecurityParameters parameters, Scope scope, IPrivacyProvider privacy) : base(header, parameters, scope, privacy) { }
    }

    public sealed class GetNextRequestMessage : SnmpMessageBase
    {
        public GetNextRequestMessage(int requestId, VersionCode version, OctetString community, IList<Variable> variables)
            : base(version, community, new PduData(SnmpType.GetNextRequestPdu, requestId, 0, 0, variables)) { }

        /// <summary>v3 form; <paramref name="report"/> is the agent's last message (null: engine discovery).</summary>
        public GetNextRequestMessage(VersionCode version, int messageId, int requestId, OctetString userName, OctetString contextName,
                                     IList<Variable> variables, IPrivacyProvider privacy, int maxMessageSize, ISnmpMessage report)
            : base(version, messageId, userName, contextName, new PduData(SnmpType.GetNextRequestPdu, requestId, 0, 0, variables),
                   privacy, maxMessageSize, report) { }

        internal GetNextRequestMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }
        internal GetNextRequestMessage(Header header, SecurityParameters parameters, Scope scope, IPrivacyProvider privacy) : base(header, parameters, scope, privacy) { }
    }

    public sealed class ResponseMessage : SnmpMessageBase
    {
        internal ResponseMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }
        internal ResponseMessage(Header header, SecurityParameters parameters, Scope scope, IPrivacyProvider privacy) : base(header, parameters, scope, privacy) { }

        public ErrorCode ErrorStatus => (ErrorCode)Scope.Pdu.ErrorStatus.ToInt32();
        public int ErrorIndex => Scope.Pdu.ErrorIndex.ToInt32();
    }

    /// <summary>Report PDU (0xA8). Agents send it in v3; a v2c one is decoded too.</summary>
    public sealed class ReportMessage : SnmpMessageBase
    {
        internal ReportMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }
        internal ReportMessage(Header header, SecurityParameters parameters, Scope scope, IPrivacyProvider privacy) : base(header, parameters, scope, privacy) { }
    }

    /// <summary>
    /// A packet whose message wrapper (version, community; or v3 header and USM parameters) decoded but whose PDU
    /// did not, or, in v3, whose digest could not be checked or scoped PDU not decrypted (user not registered,
    /// wrong key). RequestId() is the PDU's request id when that much could be read (else 0), Variables() is
    /// empty, and EncryptedScope holds the undecoded PDU (v3: scoped PDU data) octets.
    /// </summary>
    public sealed class MalformedMessage : SnmpMessageBase
    {
        private readonly byte[] _packet;

        internal MalformedMessage(VersionCode version, OctetString community, int requestId, ISnmpData encryptedScope, byte[] packet)
            : base(version, community, new PduData(SnmpType.Unknown, requestId, 0, 0, new Variable[0]))
        {
            EncryptedScope = encryptedScope;
            _packet = packet;
        }

        internal MalformedMessage(Header header, SecurityParameters parameters, ISnmpData encryptedScope, byte[] packet, IPrivacyProvider privacy)
            : base(header, parameters, new Scope(OctetString.Empty, OctetString.Empty, new PduData(SnmpType.Unknown, 0, 0, 0, new Variable[0])), privacy)
        {
            EncryptedScope = encryptedScope;
            _packet = packet;
        }

        public ISnmpData EncryptedScope { get; }

        /// <summary>The packet as received.</summary>
        public override byte[] ToBytes() => (byte[])_packet.Clone();

        public override string ToString() =>
            $"MalformedMessage {Version} {(Version == VersionCode.V3 ? "user" : "community")} {Parameters.UserName}; request id {this.RequestId()}; undecoded PDU {EncryptedScope.ToBytes().Length} octets";
    }

    public static class MessageFactory
    {
        public static IList<ISnmpMessage> ParseMessages(byte[] buffer, UserRegistry registry) =>
            ParseMessages(buffer ?? throw new ArgumentNullException(nameof(buffer)), 0, buffer.Length, registry);

        /// <summary>
        /// Decodes every message in the buffer. Garbage outside a PDU throws FormatException; a PDU that fails to decode
        /// gives a MalformedMessage. v3 messages are checked and decrypted with the keys of their user in <paramref name="registry"/>.
        /// </summary>
        public static IList<ISnmpMessage> ParseMessages(byte[] buffer, int index, int length, UserRegistry registry)
        {
            if (buffer == null) throw new ArgumentNullException(nameof(buffer));
            var result = new List<ISnmpMessage>();
            var reader = new BerReader(buffer, index, length);
            while (!reader.AtEnd)
            {
                int start = reader.Position;
                var message = reader.ReadSequence();
                result.Add(Parse(message, reader.Slice(start, reader.Position), start, registry ?? new UserRegistry()));
            }
            return result;
        }

        private static ISnmpMessage Parse(BerReader message, byte[] packet, int packetStart, UserRegistry registry)
        {
            var version = (VersionCode)message.Read<Integer32>().ToInt32();
            if (version == VersionCode.V3) return ParseV3(message, packet, packetStart, registry);
            if (version != VersionCode.V1 && version != VersionCode.V2) throw new FormatException($"Unknown SNMP version {(int)version}");
            var community = message.Read<OctetString>();

            int pduStart = message.Position;
            byte tag = message.ReadTlv(out var content);
            var rawPdu = message.Slice(pduStart, message.Position);
            CheckPduType(tag);

            PduData pdu;
            try
            {
                pdu = PduData.Decode(tag, content);
            }
            catch (FormatException)
            {
                int requestId = 0;
                try
                {
                    new BerReader(rawPdu, 0, rawPdu.Length).ReadTlv(out var again);
                    requestId = again.Read<Integer32>().ToInt32();
                }
                catch (FormatException) { }
                return new MalformedMessage(version, community, requestId, new OctetString(rawPdu), packet);
            }

            switch ((SnmpType)tag)
            {
                case SnmpType.GetRequestPdu: return new GetRequestMessage(version, community, pdu);
                case SnmpType.GetNextRequestPdu: return new GetNextRequestMessage(version, community, pdu);
                case SnmpType.ResponsePdu: return new ResponseMessage(version, community, pdu);
                default: return new ReportMessage(version, community, pdu);
            }
        }

        private static void CheckPduType(byte tag)
        {
            switch ((SnmpType)tag)
            {
                case SnmpType.GetRequestPdu:
                case SnmpType.GetNextRequestPdu:
                case SnmpType.ResponsePdu:
                case SnmpType.ReportPdu:
                    break;
                default:
                    throw new NotSupportedException($"PDU type 0x{tag:X2} ({(SnmpType)tag}) is not supported by the SharpSnmpLib stand-in");
            }
        }

        /// <summary>
        /// RFC 3412 7.2 and RFC 3414 3.2: header, USM parameters, then the scoped PDU, its digest checked and its
        /// encryption undone with the keys of the user named in the message. What can't be checked (user not
        /// registered, wrong digest), decrypted or decoded gives a MalformedMessage.
        /// </summary>
        private static ISnmpMessage ParseV3(BerReader message, byte[] packet, int packetStart, UserRegistry registry)
        {
            var global = message.ReadSequence();
            int messageId = global.Read<Integer32>().ToInt32();
            int maxSize = global.Read<Integer32>().ToInt32();
            var flags = global.Read<OctetString>().GetRaw();
            int model = global.Read<Integer32>().ToInt32();
            if (flags.Length != 1 || model != SnmpMessageBase.UserBasedSecurityModel)
                throw new FormatException($"SNMPv3: msgFlags of {flags.Length} octets, security model {model}; expected 1 octet and USM (3)");
            var header = new Header(messageId, maxSize, (SecurityLevel)flags[0]);

            if (message.ReadTlv(out var securityOctets) != (byte)SnmpType.OctetString) throw new FormatException("SNMPv3: msgSecurityParameters is no OCTET STRING");
            var usm = securityOctets.ReadSequence();
            var engineId = usm.Read<OctetString>();
            var engineBoots = usm.Read<Integer32>();
            var engineTime = usm.Read<Integer32>();
            var userName = usm.Read<OctetString>();
            if (usm.ReadTlv(out var digestField) != (byte)SnmpType.OctetString) throw new FormatException("SNMPv3: msgAuthenticationParameters is no OCTET STRING");
            int digestAt = digestField.Position - packetStart;
            var digest = digestField.ToArray();
            var parameters = new SecurityParameters(engineId, engineBoots, engineTime, userName, usm.Read<OctetString>());
            var privacy = registry.Find(userName);

            int dataStart = message.Position;
            byte dataTag = message.ReadTlv(out var data);
            var scopedData = message.Slice(dataStart, message.Position);
            try
            {
                if ((header.SecurityLevel & SecurityLevel.Authentication) != 0)
                {
                    if (!(privacy?.AuthenticationProvider is PassphraseAuthenticationProvider auth)) throw new CryptographicException($"SNMPv3: no key for user {userName}");
                    var zeroed = (byte[])packet.Clone();
                    Array.Clear(zeroed, digestAt, digest.Length);
                    if (digest.Length != PassphraseAuthenticationProvider.DigestLength || !auth.Digest(engineId.GetRaw(), zeroed).SequenceEqual(digest))
                        throw new CryptographicException("SNMPv3: wrong digest");
                }

                var plain = scopedData;
                if ((header.SecurityLevel & SecurityLevel.Privacy) != 0)
                {
                    if (dataTag != (byte)SnmpType.OctetString || !(privacy is PassphrasePrivacyProvider priv)) throw new CryptographicException($"SNMPv3: no privacy key for user {userName}");
                    plain = priv.Decrypt(data.ToArray(), engineId.GetRaw(), engineBoots.ToInt32(), engineTime.ToInt32(), parameters.PrivacyParameters.GetRaw());
                }

                var scoped = new BerReader(plain, 0, plain.Length).ReadSequence(); // DES padding may follow
                var contextEngineId = scoped.Read<OctetString>();
                var contextName = scoped.Read<OctetString>();
                byte tag = scoped.ReadTlv(out var content);
                CheckPduType(tag);
                var scope = new Scope(contextEngineId, contextName, PduData.Decode(tag, content));
                switch ((SnmpType)tag)
                {
                    case SnmpType.GetRequestPdu: return new GetRequestMessage(header, parameters, scope, privacy);
                    case SnmpType.GetNextRequestPdu: return new GetNextRequestMessage(header, parameters, scope, privacy);
                    case SnmpType.ResponsePdu: return new ResponseMessage(header, parameters, scope, privacy);
                    default: return new ReportMessage(header, parameters, scope, privacy);
                }
            }
            catch (Exception ex) when (ex is FormatException || ex is CryptographicException)
            {
                return new MalformedMessage(header, parameters, new OctetString(scopedData), packet, privacy);
            }
        }
    }

    public static class Messenger
    {
        /// <summary>Largest UDP payload; the usual msgMaxSize for v3.</summary>
        public const int MaxMessageSize = 0xFFE3;

        /// <summary>
        /// true: request / message ids use the whole Int32 range (negative ids included, as RFC 3416 allows);
        /// false: only 1..Int32.MaxValue, for agents that mishandle negative ids.
        /// </summary>
        public static bool UseFullRange { get; set; } = true;

        private static int _requestId = new Random().Next();
        private static int _messageId = new Random().Next();

        /// <summary>Ids count up from a random start, so ids in flight at the same time never repeat.</summary>
        public static int NextRequestId => Next(ref _requestId);
        public static int NextMessageId => Next(ref _messageId);

        private static int Next(ref int counter)
        {
            while (true)
            {
                int id = Interlocked.Increment(ref counter);
                if (!UseFullRange) id &= int.MaxValue;
                if (id != 0) return id;
            }
        }
    }
}

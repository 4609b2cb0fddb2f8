// Stand-in for Lextm.SharpSnmpLib (NuGet does not serve it): SNMP messages and their BER codec.
// v1 and v2c GetRequest, GetNextRequest, Response and Report messages are encoded and decoded for real
// (community-based, RFC 1157 / RFC 3416). SNMPv3 (USM) messages can be constructed so that the project's
// v3 code compiles, but encoding one (ToBytes) or parsing a v3 packet throws NotSupportedException:
// this stand-in has no USM key localisation, digests or encryption.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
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
        public Header(int messageId, SecurityLevel securityLevel)
        {
            MessageId = messageId; SecurityLevel = securityLevel;
        }
        public int MessageId { get; }
        public SecurityLevel SecurityLevel { get; }
        public override string ToString() => $"msgId {MessageId}, {SecurityLevel}";
    }

    /// <summary>USM security parameters. For v1/v2c only <see cref="UserName"/> is set: it holds the community.</summary>
    public sealed class SecurityParameters
    {
        public SecurityParameters(OctetString engineId, Integer32 engineBoots, Integer32 engineTime, OctetString userName,
                                  OctetString authenticationParameters, OctetString privacyParameters)
        {
            EngineId = engineId; EngineBoots = engineBoots; EngineTime = engineTime; UserName = userName;
            AuthenticationParameters = authenticationParameters; PrivacyParameters = privacyParameters;
        }
        public static SecurityParameters Create(OctetString community) => new SecurityParameters(null, null, null, community, null, null);

        public OctetString EngineId { get; }
        public Integer32 EngineBoots { get; }
        public Integer32 EngineTime { get; }
        public OctetString UserName { get; }
        public OctetString AuthenticationParameters { get; }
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
        public static ISnmpPdu Pdu(this ISnmpMessage message) => message.Scope.Pdu;
        public static int RequestId(this ISnmpMessage message) => message.Scope.Pdu.RequestId.ToInt32();
        public static IList<Variable> Variables(this ISnmpMessage message) => message.Scope.Pdu.Variables;
    }

    /// <summary>What the message classes share: v1/v2c encoding, and the v3 shape (which is not encoded).</summary>
    public abstract class SnmpMessageBase : ISnmpMessage
    {
        internal const string V3NotSupported =
            "SNMPv3 (USM) is not supported by the SharpSnmpLib stand-in (stubs/SharpSnmpLib): only v1 and v2c messages are encoded and decoded.";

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

        /// <summary>v3: builds header, USM parameters (engine values from the discovery report) and scope; never encoded.</summary>
        internal SnmpMessageBase(VersionCode version, int messageId, OctetString userName, OctetString contextName, ISnmpPdu pdu,
                                 IPrivacyProvider privacy, ISnmpMessage report)
        {
            if (version != VersionCode.V3) throw new ArgumentException("This constructor is for v3 messages", nameof(version));
            if (privacy == null) throw new ArgumentNullException(nameof(privacy));
            var level = SecurityLevel.Reportable;
            if (!(privacy.AuthenticationProvider is DefaultAuthenticationProvider)) level |= SecurityLevel.Authentication;
            if (!(privacy is DefaultPrivacyProvider)) level |= SecurityLevel.Privacy;
            var engine = report?.Parameters;
            Version = version;
            Header = new Header(messageId, level);
            Parameters = new SecurityParameters(engine?.EngineId ?? OctetString.Empty, engine?.EngineBoots ?? new Integer32(0),
                                                engine?.EngineTime ?? new Integer32(0), userName ?? throw new ArgumentNullException(nameof(userName)),
                                                OctetString.Empty, OctetString.Empty);
            Scope = new Scope(engine?.EngineId ?? OctetString.Empty, contextName ?? OctetString.Empty, pdu);
            Privacy = privacy;
        }

        public VersionCode Version { get; }
        public Header Header { get; }
        public SecurityParameters Parameters { get; }
        public Scope Scope { get; }
        public IPrivacyProvider Privacy { get; }

        /// <summary>SEQUENCE { version, community, PDU }. Throws NotSupportedException for v3.</summary>
        public virtual byte[] ToBytes()
        {
            if (Version == VersionCode.V3) throw new NotSupportedException(V3NotSupported);
            return Ber.Tlv((byte)SnmpType.Sequence, new[]
            {
                new Integer32((int)Version).ToBytes(), Parameters.UserName.ToBytes(), Scope.Pdu.ToBytes()
            });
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

        /// <summary>v3 form: compiles and builds, but <see cref="SnmpMessageBase.ToBytes"/> throws NotSupportedException.</summary>
        public GetRequestMessage(VersionCode version, int messageId, int requestId, OctetString userName, OctetString contextName,
                                 IList<Variable> variables, IPrivacyProvider privacy, int maxMessageSize, ISnmpMessage report)
            : base(version, messageId, userName, contextName, new PduData(SnmpType.GetRequestPdu, requestId, 0, 0, variables),
                   privacy, report) { }

        internal GetRequestMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }
    }

    public sealed class GetNextRequestMessage : SnmpMessageBase
    {
        public GetNextRequestMessage(int requestId, VersionCode version, OctetString community, IList<Variable> variables)
            : base(version, community, new PduData(SnmpType.GetNextRequestPdu, requestId, 0, 0, variables)) { }

        /// <summary>v3 form: compiles and builds, but <see cref="SnmpMessageBase.ToBytes"/> throws NotSupportedException.</summary>
        public GetNextRequestMessage(VersionCode version, int messageId, int requestId, OctetString userName, OctetString contextName,
                                     IList<Variable> variables, IPrivacyProvider privacy, int maxMessageSize, ISnmpMessage report)
            : base(version, messageId, userName, contextName, new PduData(SnmpType.GetNextRequestPdu, requestId, 0, 0, variables),
                   privacy, report) { }

        internal GetNextRequestMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }
    }

    public sealed class ResponseMessage : SnmpMessageBase
    {
        internal ResponseMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }

        public ErrorCode ErrorStatus => (ErrorCode)Scope.Pdu.ErrorStatus.ToInt32();
        public int ErrorIndex => Scope.Pdu.ErrorIndex.ToInt32();
    }

    /// <summary>Report PDU (0xA8). Agents send it in v3; a v2c one is decoded too.</summary>
    public sealed class ReportMessage : SnmpMessageBase
    {
        internal ReportMessage(VersionCode version, OctetString community, ISnmpPdu pdu) : base(version, community, pdu) { }
    }

    /// <summary>
    /// A packet whose message wrapper (version, community) decoded but whose PDU did not. RequestId() is the
    /// PDU's request id when that much could be read (else 0), Variables() is empty, and EncryptedScope holds
    /// the undecoded PDU octets.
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

        public ISnmpData EncryptedScope { get; }

        /// <summary>The packet as received.</summary>
        public override byte[] ToBytes() => (byte[])_packet.Clone();

        public override string ToString() =>
            $"MalformedMessage {Version} community {Parameters.UserName}; request id {this.RequestId()}; undecoded PDU {EncryptedScope.ToBytes().Length} octets";
    }

    public static class MessageFactory
    {
        public static IList<ISnmpMessage> ParseMessages(byte[] buffer, UserRegistry registry) =>
            ParseMessages(buffer ?? throw new ArgumentNullException(nameof(buffer)), 0, buffer.Length, registry);

        /// <summary>
        /// Decodes every message in the buffer. Garbage outside a PDU throws FormatException; a v3 packet throws
        /// NotSupportedException (this stand-in has no USM); a PDU that fails to decode gives a MalformedMessage.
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
                result.Add(Parse(message, reader.Slice(start, reader.Position)));
            }
            return result;
        }

        private static ISnmpMessage Parse(BerReader message, byte[] packet)
        {
            var version = (VersionCode)message.Read<Integer32>().ToInt32();
            if (version == VersionCode.V3) throw new NotSupportedException(SnmpMessageBase.V3NotSupported);
            if (version != VersionCode.V1 && version != VersionCode.V2) throw new FormatException($"Unknown SNMP version {(int)version}");
            var community = message.Read<OctetString>();

            int pduStart = message.Position;
            byte tag = message.ReadTlv(out var content);
            var rawPdu = message.Slice(pduStart, message.Position);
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

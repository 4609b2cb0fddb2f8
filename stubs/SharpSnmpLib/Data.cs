// Stand-in for Lextm.SharpSnmpLib (NuGet does not serve it): SNMP data types, ObjectIdentifier,
// Variable and the BER (X.690) codec underneath them. Written from the project's callers; only the
// members the project uses are here. Messages are in Messaging.cs, v3 security types in Security.cs.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;

namespace Lextm.SharpSnmpLib
{
    /// <summary>Type codes; except for Unsigned32 and Unknown each value is the BER tag on the wire.</summary>
    public enum SnmpType
    {
        EndMarker = 0x00,
        Integer32 = 0x02,
        OctetString = 0x04,
        Null = 0x05,
        ObjectIdentifier = 0x06,
        Sequence = 0x30,
        IPAddress = 0x40,
        Counter32 = 0x41,
        Gauge32 = 0x42,
        TimeTicks = 0x43,
        Opaque = 0x44,
        Counter64 = 0x46,
        NoSuchObject = 0x80,
        NoSuchInstance = 0x81,
        EndOfMibView = 0x82,
        GetRequestPdu = 0xA0,
        GetNextRequestPdu = 0xA1,
        ResponsePdu = 0xA2,
        SetRequestPdu = 0xA3,
        TrapV1Pdu = 0xA4,
        GetBulkRequestPdu = 0xA5,
        InformRequestPdu = 0xA6,
        TrapV2Pdu = 0xA7,
        ReportPdu = 0xA8,
        // Unsigned32 travels as Gauge32 (0x42). It has its own value here so that both
        // SnmpType.Gauge32.ToString() and SnmpType.Unsigned32.ToString() print their own name.
        Unsigned32 = 0x142,
        Unknown = 0xFFFF,
    }

    /// <summary>Version field of a message: 0 = v1, 1 = v2c, 3 = v3.</summary>
    public enum VersionCode { V1 = 0, V2 = 1, V3 = 3 }

    /// <summary>msgFlags of an SNMPv3 header.</summary>
    [Flags]
    public enum SecurityLevel { None = 0, Authentication = 1, Privacy = 2, Reportable = 4 }

    public interface ISnmpData
    {
        SnmpType TypeCode { get; }
        /// <summary>The whole TLV encoding (tag, length, content).</summary>
        byte[] ToBytes();
    }

    /// <summary>Shared plumbing of the scalar types: TLV encoding and value equality on the content octets.</summary>
    public abstract class SnmpDataBase : ISnmpData
    {
        internal SnmpDataBase() { }
        public abstract SnmpType TypeCode { get; }
        internal abstract byte[] Content { get; }
        public byte[] ToBytes() => Ber.Tlv((byte)TypeCode, Content);
        public override bool Equals(object obj) =>
            obj is SnmpDataBase other && other.GetType() == GetType() && other.TypeCode == TypeCode && other.Content.SequenceEqual(Content);
        public override int GetHashCode() => Content.Aggregate((int)TypeCode, (h, b) => unchecked(h * 31 + b));
        public static bool operator ==(SnmpDataBase a, SnmpDataBase b) => ReferenceEquals(a, b) || (!(a is null) && a.Equals(b));
        public static bool operator !=(SnmpDataBase a, SnmpDataBase b) => !(a == b);
    }

    public sealed class Integer32 : SnmpDataBase
    {
        private readonly int _value;
        public Integer32(int value) { _value = value; }
        public int ToInt32() => _value;
        public override SnmpType TypeCode => SnmpType.Integer32;
        internal override byte[] Content => Ber.Signed(_value);
        public override string ToString() => _value.ToString(CultureInfo.InvariantCulture);
    }

    /// <summary>The unsigned 32-bit types: one value, told apart by their type code.</summary>
    public abstract class Unsigned32Data : SnmpDataBase
    {
        private readonly uint _value;
        internal Unsigned32Data(uint value) { _value = value; }
        public uint ToUInt32() => _value;
        internal override byte[] Content => Ber.Unsigned(_value);
        public override string ToString() => _value.ToString(CultureInfo.InvariantCulture);
    }

    public sealed class Counter32 : Unsigned32Data
    {
        public Counter32(uint value) : base(value) { }
        public override SnmpType TypeCode => SnmpType.Counter32;
    }

    public sealed class Gauge32 : Unsigned32Data
    {
        public Gauge32(uint value) : base(value) { }
        public override SnmpType TypeCode => SnmpType.Gauge32;
    }

    public sealed class TimeTicks : Unsigned32Data
    {
        public TimeTicks(uint value) : base(value) { }
        public override SnmpType TypeCode => SnmpType.TimeTicks;
    }

    public sealed class Counter64 : SnmpDataBase
    {
        private readonly ulong _value;
        public Counter64(ulong value) { _value = value; }
        public ulong ToUInt64() => _value;
        public override SnmpType TypeCode => SnmpType.Counter64;
        internal override byte[] Content => Ber.Unsigned(_value);
        public override string ToString() => _value.ToString(CultureInfo.InvariantCulture);
    }

    public sealed class IP : SnmpDataBase
    {
        private readonly byte[] _raw;
        public IP(IPAddress address) { _raw = (address ?? throw new ArgumentNullException(nameof(address))).GetAddressBytes(); }
        public IP(byte[] raw) { _raw = (byte[])(raw ?? throw new ArgumentNullException(nameof(raw))).Clone(); }
        public IPAddress ToIPAddress() => new IPAddress(_raw);
        public override SnmpType TypeCode => SnmpType.IPAddress;
        internal override byte[] Content => _raw;
        public override string ToString() => _raw.Length == 4 || _raw.Length == 16 ? ToIPAddress().ToString() : Ber.Hex(_raw);
    }

    public sealed class OctetString : SnmpDataBase
    {
        private readonly byte[] _raw;
        public static readonly OctetString Empty = new OctetString(new byte[0]);
        public OctetString(byte[] raw) { _raw = (byte[])(raw ?? throw new ArgumentNullException(nameof(raw))).Clone(); }
        public OctetString(string content) : this(content, Encoding.UTF8) { }
        public OctetString(string content, Encoding encoding) { _raw = encoding.GetBytes(content ?? throw new ArgumentNullException(nameof(content))); }
        public byte[] GetRaw() => (byte[])_raw.Clone();
        public string ToString(Encoding encoding) => encoding.GetString(_raw);
        public override string ToString() => ToString(Encoding.UTF8);
        /// <summary>Upper-case hex digits, no separators.</summary>
        public string ToHexString() => Ber.Hex(_raw);
        public override SnmpType TypeCode => SnmpType.OctetString;
        internal override byte[] Content => _raw;
    }

    public sealed class Opaque : SnmpDataBase
    {
        private readonly byte[] _raw;
        public Opaque(byte[] raw) { _raw = (byte[])(raw ?? throw new ArgumentNullException(nameof(raw))).Clone(); }
        public byte[] GetRaw() => (byte[])_raw.Clone();
        public override SnmpType TypeCode => SnmpType.Opaque;
        internal override byte[] Content => _raw;
        public override string ToString() => Ber.Hex(_raw);
    }

    public sealed class Null : SnmpDataBase
    {
        public override SnmpType TypeCode => SnmpType.Null;
        internal override byte[] Content => new byte[0];
        public override string ToString() => "Null";
    }

    /// <summary>v2c exception value: the agent knows no such object.</summary>
    public sealed class NoSuchObject : SnmpDataBase
    {
        public override SnmpType TypeCode => SnmpType.NoSuchObject;
        internal override byte[] Content => new byte[0];
        public override string ToString() => "NoSuchObject";
    }

    /// <summary>v2c exception value: the object exists but has no such instance.</summary>
    public sealed class NoSuchInstance : SnmpDataBase
    {
        public override SnmpType TypeCode => SnmpType.NoSuchInstance;
        internal override byte[] Content => new byte[0];
        public override string ToString() => "NoSuchInstance";
    }

    /// <summary>v2c exception value: a GetNext ran past the last object.</summary>
    public sealed class EndOfMibView : SnmpDataBase
    {
        public override SnmpType TypeCode => SnmpType.EndOfMibView;
        internal override byte[] Content => new byte[0];
        public override string ToString() => "EndOfMibView";
    }

    /// <summary>A value whose tag this stand-in has no class for; kept as its raw content.</summary>
    internal sealed class RawData : SnmpDataBase
    {
        private readonly byte _tag;
        private readonly byte[] _raw;
        public RawData(byte tag, byte[] raw) { _tag = tag; _raw = raw; }
        public override SnmpType TypeCode => (SnmpType)_tag;
        internal override byte[] Content => _raw;
        public override string ToString() => $"[tag 0x{_tag:X2}] {Ber.Hex(_raw)}";
    }

    /// <summary>An OID; immutable, ordered arc by arc (a prefix sorts before its extensions).</summary>
    public sealed class ObjectIdentifier : SnmpDataBase, IComparable<ObjectIdentifier>, IComparable
    {
        private readonly uint[] _arcs;

        public ObjectIdentifier(uint[] id)
        {
            if (id == null) throw new ArgumentNullException(nameof(id));
            if (id.Length == 0) throw new ArgumentException("An OID needs at least one arc", nameof(id));
            _arcs = (uint[])id.Clone();
        }

        /// <summary>Dotted form, e.g. "1.3.6.1.2.1.1.1.0"; a leading dot is allowed.</summary>
        public ObjectIdentifier(string text) : this(Parse(text)) { }

        private static uint[] Parse(string text)
        {
            if (text == null) throw new ArgumentNullException(nameof(text));
            var parts = text.Trim().TrimStart('.').Split('.');
            var arcs = new uint[parts.Length];
            for (int i = 0; i < parts.Length; i++)
                if (!uint.TryParse(parts[i], NumberStyles.None, CultureInfo.InvariantCulture, out arcs[i]))
                    throw new ArgumentException($"Not a dotted OID: '{text}'", nameof(text));
            return arcs;
        }

        /// <summary>The arcs, as a copy the caller may change.</summary>
        public uint[] ToNumerical() => (uint[])_arcs.Clone();

        /// <summary>A new OID with one more arc; this one is left unchanged.</summary>
        public ObjectIdentifier Append(uint id) => new ObjectIdentifier(_arcs.Concat(new[] { id }).ToArray());

        public int CompareTo(ObjectIdentifier other)
        {
            if (other is null) return 1;
            int n = Math.Min(_arcs.Length, other._arcs.Length);
            for (int i = 0; i < n; i++)
                if (_arcs[i] != other._arcs[i]) return _arcs[i] < other._arcs[i] ? -1 : 1;
            return _arcs.Length.CompareTo(other._arcs.Length);
        }

        public int CompareTo(object obj) => obj is null || obj is ObjectIdentifier
            ? CompareTo((ObjectIdentifier)obj)
            : throw new ArgumentException("Not an ObjectIdentifier", nameof(obj));

        public int Compare(ObjectIdentifier other) => CompareTo(other);

        public static bool operator <(ObjectIdentifier a, ObjectIdentifier b) => Cmp(a, b) < 0;
        public static bool operator >(ObjectIdentifier a, ObjectIdentifier b) => Cmp(a, b) > 0;
        public static bool operator <=(ObjectIdentifier a, ObjectIdentifier b) => Cmp(a, b) <= 0;
        public static bool operator >=(ObjectIdentifier a, ObjectIdentifier b) => Cmp(a, b) >= 0;
        private static int Cmp(ObjectIdentifier a, ObjectIdentifier b) => a is null ? (b is null ? 0 : -1) : a.CompareTo(b);

        public override bool Equals(object obj) => obj is ObjectIdentifier o && o._arcs.SequenceEqual(_arcs);
        public override int GetHashCode() => _arcs.Aggregate(17, (h, a) => unchecked(h * 31 + (int)a));
        public override string ToString() => string.Join(".", _arcs);
        public override SnmpType TypeCode => SnmpType.ObjectIdentifier;
        internal override byte[] Content => Ber.EncodeOid(_arcs);
    }

    /// <summary>One variable binding: an OID and its value (Null in a request).</summary>
    public sealed class Variable
    {
        public Variable(ObjectIdentifier id) : this(id, new Null()) { }
        public Variable(ObjectIdentifier id, ISnmpData data)
        {
            Id = id ?? throw new ArgumentNullException(nameof(id));
            Data = data ?? new Null();
        }

        public ObjectIdentifier Id { get; }
        public ISnmpData Data { get; }

        public override bool Equals(object obj) => obj is Variable v && v.Id.Equals(Id) && v.Data.ToBytes().SequenceEqual(Data.ToBytes());
        public override int GetHashCode() => Id.GetHashCode();
        public override string ToString() => $"{Id} = {Data.TypeCode}: {Data}";
    }

    /// <summary>BER (X.690 definite-length) encoding and decoding, as SNMP uses it.</summary>
    internal static class Ber
    {
        public static byte[] Tlv(byte tag, byte[] content)
        {
            var length = EncodeLength(content.Length);
            var result = new byte[1 + length.Length + content.Length];
            result[0] = tag;
            Buffer.BlockCopy(length, 0, result, 1, length.Length);
            Buffer.BlockCopy(content, 0, result, 1 + length.Length, content.Length);
            return result;
        }

        public static byte[] Tlv(byte tag, IEnumerable<byte[]> parts) => Tlv(tag, parts.SelectMany(p => p).ToArray());

        private static byte[] EncodeLength(int length)
        {
            if (length < 0x80) return new[] { (byte)length };
            var bytes = new List<byte>();
            for (; length > 0; length >>= 8) bytes.Insert(0, (byte)length);
            bytes.Insert(0, (byte)(0x80 | bytes.Count));
            return bytes.ToArray();
        }

        /// <summary>Shortest two's complement form.</summary>
        public static byte[] Signed(long value)
        {
            var bytes = new List<byte>();
            do { bytes.Insert(0, (byte)value); value >>= 8; }
            while (!(value == 0 && (bytes[0] & 0x80) == 0) && !(value == -1 && (bytes[0] & 0x80) != 0));
            return bytes.ToArray();
        }

        /// <summary>Shortest form of a non-negative value (a leading 0 keeps it positive).</summary>
        public static byte[] Unsigned(ulong value)
        {
            var bytes = new List<byte>();
            do { bytes.Insert(0, (byte)value); value >>= 8; } while (value != 0);
            if ((bytes[0] & 0x80) != 0) bytes.Insert(0, 0);
            return bytes.ToArray();
        }

        public static long ReadSigned(byte[] b, int offset, int length)
        {
            if (length < 1 || length > 8) throw new FormatException($"BER: integer of {length} octets");
            long value = (sbyte)b[offset];
            for (int i = 1; i < length; i++) value = (value << 8) | b[offset + i];
            return value;
        }

        // Lenient: agents that forget the leading 0 of a counter >= 2^31 still decode to the intended value.
        public static ulong ReadUnsigned(byte[] b, int offset, int length)
        {
            if (length < 1) throw new FormatException("BER: empty integer");
            while (length > 1 && b[offset] == 0) { offset++; length--; }
            if (length > 8) throw new FormatException($"BER: unsigned integer of {length} octets");
            ulong value = 0;
            for (int i = 0; i < length; i++) value = (value << 8) | b[offset + i];
            return value;
        }

        public static byte[] EncodeOid(uint[] arcs)
        {
            var bytes = new List<byte>();
            AddBase128(bytes, arcs[0] * 40UL + (arcs.Length > 1 ? arcs[1] : 0));
            for (int i = 2; i < arcs.Length; i++) AddBase128(bytes, arcs[i]);
            return bytes.ToArray();
        }

        private static void AddBase128(List<byte> bytes, ulong value)
        {
            int start = bytes.Count;
            bytes.Add((byte)(value & 0x7F));
            for (value >>= 7; value != 0; value >>= 7) bytes.Insert(start, (byte)(0x80 | (value & 0x7F)));
        }

        public static uint[] DecodeOid(byte[] b, int offset, int length)
        {
            if (length == 0) throw new FormatException("BER: empty OID");
            var arcs = new List<uint>();
            ulong value = 0;
            for (int i = 0; i < length; i++)
            {
                value = (value << 7) | (uint)(b[offset + i] & 0x7F);
                if (value > uint.MaxValue + 80UL) throw new FormatException("BER: OID arc too large");
                if ((b[offset + i] & 0x80) != 0) continue;
                if (arcs.Count == 0)
                {
                    uint first = value < 40 ? 0u : value < 80 ? 1u : 2u;
                    arcs.Add(first);
                    arcs.Add((uint)(value - first * 40));
                }
                else
                {
                    if (value > uint.MaxValue) throw new FormatException("BER: OID arc too large");
                    arcs.Add((uint)value);
                }
                value = 0;
            }
            if ((b[offset + length - 1] & 0x80) != 0) throw new FormatException("BER: OID ends inside an arc");
            return arcs.ToArray();
        }

        /// <summary>Builds the value object for one TLV.</summary>
        public static ISnmpData Decode(byte tag, byte[] b, int offset, int length)
        {
            byte[] Raw() { var r = new byte[length]; Buffer.BlockCopy(b, offset, r, 0, length); return r; }
            switch ((SnmpType)tag)
            {
                case SnmpType.Integer32: return new Integer32(unchecked((int)ReadSigned(b, offset, length)));
                case SnmpType.OctetString: return new OctetString(Raw());
                case SnmpType.Null: return new Null();
                case SnmpType.ObjectIdentifier: return new ObjectIdentifier(DecodeOid(b, offset, length));
                case SnmpType.IPAddress: return new IP(Raw());
                case SnmpType.Counter32: return new Counter32(unchecked((uint)ReadUnsigned(b, offset, length)));
                case SnmpType.Gauge32: return new Gauge32(unchecked((uint)ReadUnsigned(b, offset, length)));
                case SnmpType.TimeTicks: return new TimeTicks(unchecked((uint)ReadUnsigned(b, offset, length)));
                case SnmpType.Opaque: return new Opaque(Raw());
                case SnmpType.Counter64: return new Counter64(ReadUnsigned(b, offset, length));
                case SnmpType.NoSuchObject: return new NoSuchObject();
                case SnmpType.NoSuchInstance: return new NoSuchInstance();
                case SnmpType.EndOfMibView: return new EndOfMibView();
                default: return new RawData(tag, Raw());
            }
        }

        /// <summary>The low <paramref name="length"/> octets of the value, most significant first.</summary>
        public static byte[] BigEndian(ulong value, int length) => Enumerable.Range(0, length).Select(i => (byte)(value >> (8 * (length - 1 - i)))).ToArray();

        public static string Hex(byte[] bytes) => string.Concat(bytes.Select(x => x.ToString("X2")));
    }

    /// <summary>Reads consecutive TLVs from a slice of a buffer.</summary>
    internal sealed class BerReader
    {
        private readonly byte[] _buffer;
        private int _position;
        private readonly int _end;

        public BerReader(byte[] buffer, int offset, int length)
        {
            if (offset < 0 || length < 0 || offset + length > buffer.Length) throw new ArgumentOutOfRangeException(nameof(length));
            _buffer = buffer; _position = offset; _end = offset + length;
        }

        public bool AtEnd => _position >= _end;
        public int Position => _position;
        public byte[] Slice(int from, int to) { var r = new byte[to - from]; Buffer.BlockCopy(_buffer, from, r, 0, r.Length); return r; }
        public byte[] ToArray() => Slice(_position, _end);

        /// <summary>Reads one TLV; returns its tag and a reader over its content.</summary>
        public byte ReadTlv(out BerReader content)
        {
            if (_position >= _end) throw new FormatException("BER: unexpected end of data");
            byte tag = _buffer[_position++];
            if ((tag & 0x1F) == 0x1F) throw new FormatException($"BER: multi-octet tag 0x{tag:X2} not supported");
            if (_position >= _end) throw new FormatException("BER: missing length");
            int length = _buffer[_position++];
            if (length == 0x80) throw new FormatException("BER: indefinite length not allowed in SNMP");
            if (length > 0x80)
            {
                int count = length & 0x7F;
                if (count > 4 || _position + count > _end) throw new FormatException("BER: bad length");
                length = 0;
                for (int i = 0; i < count; i++) length = (length << 8) | _buffer[_position++];
                if (length < 0) throw new FormatException("BER: bad length");
            }
            if (length > _end - _position) throw new FormatException("BER: length runs past the end of the data");
            content = new BerReader(_buffer, _position, length);
            _position += length;
            return tag;
        }

        public BerReader ReadSequence()
        {
            byte tag = ReadTlv(out var content);
            if (tag != (byte)SnmpType.Sequence) throw new FormatException($"BER: expected SEQUENCE, found tag 0x{tag:X2}");
            return content;
        }

        public ISnmpData ReadData()
        {
            byte tag = ReadTlv(out var c);
            return Ber.Decode(tag, c._buffer, c._position, c._end - c._position);
        }

        public T Read<T>() where T : class, ISnmpData =>
            ReadData() as T ?? throw new FormatException($"BER: expected {typeof(T).Name}");
    }
}

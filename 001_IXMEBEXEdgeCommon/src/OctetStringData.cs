/*
 * Wraps a byte sequence read as an octet string and converts it to and from byte arrays, int
 * arrays, strings, hex text and a big-endian single-precision number. Outside code gets instances
 * only through the implicit conversions or TryParse, which accepts several input shapes. The
 * private constructors route every source into one byte array. Strings are encoded as UTF-8 and
 * decoded with bytes below 32 dropped. The ASCII helpers either strip bytes outside the printable
 * range or escape them.
 */
using IXMEBEX.Edge.Common.Helpers;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;

namespace IXMEBEX.Edge.Common
{
	[DebuggerDisplay("{" + nameof(_byteArray) + "}")]
	public class OctetStringData
	{
		private readonly byte[] _byteArray;

		private static readonly Encoding DefaultEncoding = Encoding.UTF8;

		private Encoding CharacterEncoding { get; set; }

		private OctetStringData(string stringValue) : this(stringValue, DefaultEncoding) { }

		private OctetStringData(string stringValue, Encoding encoding)
			: this(encoding.GetBytes(stringValue), encoding)
		{ }

		private OctetStringData(IEnumerable<int> intArray) : this(intArray, DefaultEncoding) { }

		/// <summary>
		/// Each int is cast to a byte, so only its low 8 bits remain, e.g. 300 becomes 44. A null
		/// sequence is passed on as null.
		/// </summary>
		private OctetStringData(IEnumerable<int> intArray, Encoding encoding)
			: this((intArray != null) ? intArray.Select(x => (byte)x).ToArray() : null, encoding)
		{ }

		private OctetStringData(IEnumerable<byte> byteArray) : this(byteArray, DefaultEncoding) { }

		private OctetStringData(IEnumerable<byte> byteArray, Encoding encoding)
		{
			// ToArray makes a new array, so later changes to the source sequence do not reach this
			// instance.
			_byteArray = byteArray.ToArray();
			CharacterEncoding = encoding;
		}

		public static implicit operator OctetStringData(byte[] byteArray) => new OctetStringData(byteArray);
		public static implicit operator OctetStringData(int[] intArray) => new OctetStringData(intArray);
		public static implicit operator OctetStringData(string stringValue) => new OctetStringData(stringValue);

		public static implicit operator byte[](OctetStringData osObject) => osObject.ToBytes();
		public static implicit operator int[](OctetStringData osObject) => osObject.ToIntArray();
		public static implicit operator string(OctetStringData osObject) => osObject.ToString();

		/// <summary>
		/// Returns the internal array itself, so changes made through it alter this instance.
		/// </summary>
		public byte[] ToBytes() => _byteArray;

		public string ToHexString(string delimiter = "") => _byteArray.ToHexString(delimiter);

		public int[] ToIntArray()
		{
			return _byteArray?.Select(x => (int)x).ToArray();
		}

		/// <summary>
		/// Copies one to four bytes into the front of a zero-filled four-byte buffer and reads it
		/// as a big-endian IEEE single. For example, {0x3F, 0x80} becomes 3F 80 00 00, which gives
		/// 1.0. Null, empty or longer data returns false with result 0. A NaN or infinity bit
		/// pattern makes the decimal cast throw OverflowException.
		/// </summary>
		public bool TryParseSinglePrecision(out decimal result)
		{
			result = 0;

			if (_byteArray != null && _byteArray.Length > 0 && _byteArray.Length <= 4)
			{
				byte[] fourBytes = new byte[4];
				Buffer.BlockCopy(_byteArray, 0, fourBytes, 0, _byteArray.Length);
				// BitConverter reads bytes in machine order, so the big-endian buffer is reversed
				// on little-endian hosts.
				if (BitConverter.IsLittleEndian)
				{
					Array.Reverse(fourBytes);
				}

				result = (decimal)BitConverter.ToSingle(fourBytes, 0);
				return true;
			}

			return false;
		}

		public override string ToString() => ToString(DefaultEncoding);

		/// <summary>
		/// Encoding.GetEncoding throws for a name it does not know.
		/// </summary>
		public string ToString(string encodingType) => ToString(Encoding.GetEncoding(encodingType));

		public string ToString(Encoding encodingType)
		{
			if (_byteArray != null && encodingType != null)
			{
				// Bytes below 32 are removed before decoding, so a trailing zero or a CR/LF pair
				// disappears. Null data or a null encoding gives null.
				return encodingType.GetString(_byteArray.Where(x => x >= 32).ToArray());
			}

			return null;
		}

		public OctetStringData StripNonAscii()
		{
			// Keeps only printable ASCII 32 to 126, e.g. bytes for "A", tab, "B" become "AB".
			return new OctetStringData(_byteArray?.Where(x => x >= 32 && x <= 126));
		}

		public OctetStringData EscapeNonAscii()
		{
			return new OctetStringData(ToEscapedAsciiBytes(_byteArray));
		}

		/// <summary>
		/// Passes printable ASCII through and writes every other byte as backslash, 'x' and two
		/// uppercase hex digits, so 0x0A becomes "\x0A". The result is produced lazily, when it is
		/// enumerated.
		/// </summary>
		public static IEnumerable<byte> ToEscapedAsciiBytes(byte[] input)
		{
			foreach (var b in input)
			{
				if (b >= 32 && b <= 126)
				{
					yield return b;
				}
				else
				{
					yield return (byte)'\\';
					yield return (byte)'x';
					// The high nibble comes first: for 0xC3, masking with 0xF0 gives 0xC0, and
					// shifting right by 4 gives 12, which maps to 'C'. The low nibble, 3, gives
					// '3'.
					yield return HexAsciiValues[(b & 0xf0) >> 4];
					yield return HexAsciiValues[b & 0x0f];
				}
			}
		}

		/// <summary>
		/// Maps each nibble value from 0 to 15 to its uppercase ASCII hex digit.
		/// </summary>
		private static readonly byte[] HexAsciiValues =
			new[]
			{
				(byte) '0',
				(byte) '1',
				(byte) '2',
				(byte) '3',
				(byte) '4',
				(byte) '5',
				(byte) '6',
				(byte) '7',
				(byte) '8',
				(byte) '9',
				(byte) 'A',
				(byte) 'B',
				(byte) 'C',
				(byte) 'D',
				(byte) 'E',
				(byte) 'F'
			};

		/// <summary>
		/// Accepts an existing instance as it is, a JSON array holding only integer tokens, a byte
		/// array, an int array or a string; anything else, including null, returns false.
		/// </summary>
		public static bool TryParse(object dataObject, out OctetStringData osObject)
		{
			// Starting from an empty instance means the out value is empty, never null, whenever
			// false is returned.
			osObject = new OctetStringData("");

			if (dataObject == null)
			{
				return false;
			}
			else if (dataObject is OctetStringData octetStringObject)
			{
				osObject = octetStringObject;
				return true;
			}
			else if (dataObject is JArray osArray)
			{
				// Any exception thrown while converting the tokens is reported as false.
				try
				{
					// An empty JSON array passes this check and gives an empty instance with true.
					if (osArray.All(x => x.Type == JTokenType.Integer))
					{
						osObject = osArray.Select(jv => (int)jv).ToArray();
						return true;
					}

					return false;
				}
				catch (Exception)
				{
					return false;
				}
			}
			else if (dataObject is byte[] byteArray)
			{
				osObject = byteArray;
				return true;
			}
			else if (dataObject is int[] intArray)
			{
				osObject = intArray;
				return true;
			}
			else if (dataObject is string stringValue)
			{
				osObject = stringValue;
				return true;
			}

			return false;
		}
	}
}

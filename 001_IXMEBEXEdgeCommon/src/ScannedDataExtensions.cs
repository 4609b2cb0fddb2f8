/*
 * Interprets a scanned value: it classifies SNMP error results, turns a value into text according
 * to its type name, and flattens the data object into bytes. ApplyEncoding hands numbers and octet
 * strings to CharacterEncoding helpers and lets the caller choose how SNMP errors surface.
 * ToByteArray picks a byte layout for each runtime type, and array elements up to 255 shrink to
 * one byte.
 */
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using System;
using System.Linq;

namespace IXMEBEX.Edge.Common
{
	public static class ScannedDataExtensions
	{
		/// <summary>
		/// Chooses what ApplyEncoding does with an SnmpError value: throw SnmpException, return
		/// null, or return the error text.
		/// </summary>
		public enum ApplyEncodingErrorHandling
		{
			Throw,
			ReturnNull,
			ReturnErrorText
		}

		public static bool IsSnmpError(this ScannedData scannedData)
		{
			// DataType must be non-null; the comparison ignores case and culture.
			return scannedData.DataType.Equals("snmperror", StringComparison.InvariantCultureIgnoreCase);
		}

		public static bool IsSnmpTimeout(this ScannedData scannedData)
		{
			// A timeout is an SNMP error whose data text contains "communication timed out" in any
			// case; null data gives false.
			return scannedData.IsSnmpError() &&
				   scannedData.Data?.ToString().Contains("communication timed out", StringComparison.InvariantCultureIgnoreCase) == true;
		}

		public static bool IsSnmpNoSuchName(this ScannedData scannedData)
		{
			return scannedData.IsSnmpError() &&
				scannedData.Data?.ToString().Equals("nosuchname", StringComparison.InvariantCultureIgnoreCase) == true;
		}

		public static string ApplyEncoding(
			this ScannedData scannedData,
			OctetStringEncoding osDataEncoding,
			LocalEncoding localCharacterEncoding = null,
			ApplyEncodingErrorHandling snmpExceptions = ApplyEncodingErrorHandling.Throw)
		{
			// This switch is case-sensitive, unlike IsSnmpError, so a type of "snmperror" falls to
			// the default branch and returns its text.
			switch (scannedData.DataType)
			{
				case "Integer":
				case "Integer32":
				case "Counter32":
					return CharacterEncoding.GetDecimalAsString(scannedData.Data);
				case "ObjectIdentifier":
					return scannedData.Data?.ToString().Trim('.');
				case "OctetString":
					return CharacterEncoding.EncodeOctetString(scannedData.Data, osDataEncoding, localCharacterEncoding);
				case "SnmpError":
					switch (snmpExceptions)
					{
						case ApplyEncodingErrorHandling.ReturnNull:
							return null;
						case ApplyEncodingErrorHandling.ReturnErrorText:
							return scannedData.Data?.ToString();
						default:
							throw new SnmpException(
								$"SNMP protocol error occurred, {scannedData.Id}: {scannedData.DataType} - {scannedData.Data}");
					}
				default:
					return scannedData.Data?.ToString();
			}
		}

		/// <summary>
		/// Null input or an unhandled data type gives an empty array; a byte array is returned as
		/// the same instance.
		/// </summary>
		public static byte[] ToByteArray(this ScannedData data)
		{
			byte[] emptyByteArray = new byte[0];

			if (data == null)
			{
				return emptyByteArray;
			}

			if (data.Data is byte[] byteArray)
			{
				return byteArray;
			}

			switch (data.Data)
			{
				case byte dataByte:
					return new[] { dataByte };
				case string dataString:
					// ASCII encoding turns any character above 127 into '?'.
					return System.Text.Encoding.ASCII.GetBytes(dataString);
				case char[] charArray:
					// Each char keeps only its low 8 bits.
					return charArray.SelectMany(GetBytes).ToArray();
				case short[] shortArray:
					// Elements up to 255 take one byte and larger ones take their full big-endian
					// width, so int[] {1, 300} gives 01 00 00 01 2C. Negative elements also pass
					// the test and keep their low byte, so -1 gives FF.
					return shortArray.SelectMany(x => GetBytes(x, true)).ToArray();
				case int[] intArray:
					return intArray.SelectMany(x => GetBytes(x, true)).ToArray();
				case long[] longArray:
					return longArray.SelectMany(x => GetBytes(x, true)).ToArray();
				// A single number always takes its full big-endian width, e.g. int 1 gives 00 00
				// 00 01.
				case char dataChar:
					return GetBytes(dataChar);
				case short dataShort:
					return GetBytes(dataShort);
				case int dataInt:
					return GetBytes(dataInt);
				case long dataLong:
					return GetBytes(dataLong);
				default:
					return emptyByteArray;
			}
		}

		private static byte[] GetBytes(char val)
		{
			return new[] { (byte)val };
		}

		/// <summary>
		/// With convertToByte set, any value not above 255, negatives included, is cut to its low
		/// byte. Otherwise the two bytes are returned in big-endian order.
		/// </summary>
		private static byte[] GetBytes(short val, bool convertToByte = false)
		{
			if (convertToByte && val <= byte.MaxValue)
			{
				return new[] { (byte)val };
			}

			var bytes = BitConverter.GetBytes(val);

			if (BitConverter.IsLittleEndian)
			{
				Array.Reverse(bytes);
			}

			return bytes;
		}

		/// <summary>
		/// Same rule as the short overload, with four bytes.
		/// </summary>
		private static byte[] GetBytes(int val, bool convertToByte = false)
		{
			if (convertToByte && val <= byte.MaxValue)
			{
				return new[] { (byte)val };
			}

			var bytes = BitConverter.GetBytes(val);

			if (BitConverter.IsLittleEndian)
			{
				Array.Reverse(bytes);
			}

			return bytes;
		}

		/// <summary>
		/// Same rule as the short overload, with eight bytes.
		/// </summary>
		private static byte[] GetBytes(long val, bool convertToByte = false)
		{
			if (convertToByte && val <= byte.MaxValue)
			{
				return new[] { (byte)val };
			}

			var bytes = BitConverter.GetBytes(val);

			if (BitConverter.IsLittleEndian)
			{
				Array.Reverse(bytes);
			}

			return bytes;
		}
	}
}

using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using IXMEBEX.Edge.Common.Helpers;

namespace DataConversion
{
	/// <summary>
	/// Helper class containing methods for manipulating strings.
	/// </summary>
	internal class ValueConverter
	{
		private static readonly IXMEBEX.Edge.Common.Helpers.AppendedLogger Logger = IXMEBEX.Edge.Common.Helpers.AppendedLogger.GetLogger(StringTable.c85148a9403e6ab94c72458cb0bc361bf(19454));

        public static string FormatDateTime(DateTime value)
        {
			string extra = "";				
			if (value.Kind == DateTimeKind.Unspecified)
			{				
				extra = " (unspecfied)";
			}
			else
			{				
				extra = " UTC";
			}

			return value.ToString("dd.MM.yyyy HH:mm:ss.ffffff").Replace(":", "") + extra;
        }

		/// <summary>
		/// Converts a hexadecimal string representation of an encoded DateTime to its string representation
		/// </summary>
		/// <param name="hexString">Hex String representing an array of bytes</param>
		/// <returns>String representation of the DateTime encoded in the given hex string</returns>
		public static string FormatHexDateTime(string hexString)
        {
			if (!string.IsNullOrEmpty(hexString))
			{
				byte[] value = Enumerable.ToArray(Enumerable.Select(Enumerable.Where(Enumerable.Range(0, hexString.Length), (int c) => c % 2 == 0), (int c) => Convert.ToByte(hexString.Substring(c, 2), 16)));

				return FormatDateTimeBytes(value);				
			}

            return null;
        }

		/// <summary>
		/// Converts a byte array to a string version of a DateTime object
		/// </summary>
		/// <param name="value">Byte Array for the encoded DateTime</param>
		/// <returns>String representation of the DateTime object</returns>
		public static string FormatDateTimeBytes(byte[] value)
        {
			if (value != null)
			{
				int length = value.Length;

				if (length == 11 || length == 12)
				{
					byte[] reversedDate;

					if (!BitConverter.IsLittleEndian)
					{
						reversedDate = new byte[4];

						reversedDate[2] = value[2];
						reversedDate[3] = value[3];
					}
					else
					{
						reversedDate = new byte[4];

						reversedDate[0] = value[3];
						reversedDate[1] = value[2];
					}

					int year = BitConverter.ToInt32(reversedDate, 0);
					int month = value[4];
					int dayOfMonth = value[5];
					int hr = value[6];
					int min = value[7];
					int sec = value[8];
					int ms = value[9] * 100;			// about 10 per s 
					return FormatDateTime(new DateTime(year, month, dayOfMonth, hr, min, sec, ms, DateTimeKind.Unspecified));
				}
			}
			return null;
        }

		/// <summary>
		/// Converts a string representation of an encoded metric to its original value
		/// </summary>
		/// <param name="encodedString">String representing encoded statistics</param>
		/// <returns>Original string versionother encoded metric</returns>
		public static string DecodeCharCodes(string encodedString)
        {
			string decodedString = string.Empty;
			if (encodedString == null)
			{
				return string.Empty;
			}

			if (encodedString.Length % 2 != 0)
			{
				encodedString = "0" + encodedString;
			}

			for (int i = 0; i < encodedString.Length; i += 2)
			{
				string codeByte = encodedString.Substring(i, 2);
				decodedString += Convert.ToChar(Convert.ToInt32(codeByte)).ToString();
			}

			return decodedString;
        }

		/// <summary>
		/// Converts a hex string to the numerical representation
		/// </summary>
		/// <param name="hexString">Hex string value</param>
		/// <returns>Numerical value represented by the hex string</returns>
		public static byte ParseByte(string hexString)
        {
			return Convert.ToByte(hexString, 16);
        }

		/// <summary>
		/// Converts a hex string to the numerical representation
		/// </summary>
		/// <param name="hexString">Hex string value</param>
		/// <returns>Numerical value represented by the hex string</returns>
		public static int ParseInt32(string hexString)
        {
			return Convert.ToInt32(hexString, 16);
        }

		/// <summary>
		/// Converts a hex string to the numerical representation
		/// </summary>
		/// <param name="hexString">Hex string value</param>
		/// <returns>Numerical value represented by the hex string</returns>
		public static long ParseInt64(string hexString)
        {
			return Convert.ToInt64(hexString, 16);
        }

		/// <summary>
		/// Converts a hex string version of a number to the original numerical string version of the number
		/// </summary>
		/// <param name="hexString">Hex string value</param>
		/// <returns>Numerical string form of the hex string value, or an empty string if the string version is invalid</returns>
		public static string DecodeBaseNumber(string hexString)
        {
			try
			{
				if (hexString == null)
				{
					return string.Empty;
				}

				hexString = hexString.Replace("0x", "")
					.Replace("0X", "")
					.ToUpper();

				double decimalValue = 0;

				int strLen = hexString.Length;

				if (strLen == 0)
				{
					throw new Exception("Hex value was empty.");
				}

				for (int i = strLen; i >= 1; i -= 1)
				{
					string singleHex = hexString.Substring(i - 1, 1);

					int numPos = "0123456789ABCDEF".IndexOf(singleHex, StringComparison.Ordinal);
                    double bytePos = Math.Pow(16, (strLen - i));

					decimalValue += (numPos * bytePos);

				}
				return decimalValue.ToString(CultureInfo.InvariantCulture);
			}
			catch (Exception ex)
			{
				Logger.Error(ex.Message);
				Logger.Trace(() => ex.StackTrace);
			}
			return string.Empty;
        }

		/// <summary>
		/// Converts a string value to an array of its characters numerical representation
		/// </summary>
		/// <param name="value">String value</param>
		/// <returns>Array of numbers for each character in the given string</returns>
		public static byte[] GetUtf8Bytes(string value)
        {
			if (!string.IsNullOrEmpty(value))
			{
				return Encoding.UTF8.GetBytes(value);
			}
			return null;
        }

		/// <summary>
		/// Converts an array of numbers to its string representation
		/// </summary>
		/// <param name="bytes">Array of numbers</param>
		/// <returns>String representation of the given array</returns>
		public static string JoinUInts(uint[] bytes)
        {
			StringBuilder stringBuilder = new StringBuilder();
			if (bytes == null)
			{
				stringBuilder.Append("<null>");
			}
			else
			{
				for (int index = 0; index < bytes.Length; ++index)
				{
					if (index > 0)
					{
						stringBuilder.Append(".");
					}
					stringBuilder.Append(bytes[index].ToString());
				}
			}
			return stringBuilder.ToString();
        }

		/// <summary>
		/// Parses a string representation of an array of numbers to an array of numbers
		/// </summary>
		/// <param name="value">String representation of an array of numbers</param>
		/// <returns>Array of numbers for the given string</returns>
		public static uint[] ParseUIntArray(string value)
        {
			if (value != null)
			{
				value = value.Trim('.');
				value = value.Trim('\0');
			}
            if (value == null || value.Length <= 0)
                return null;
            // check the string only contains dots and numbers
            Match match = Regex.Match(value, StringTable.c85148a9403e6ab94c72458cb0bc361bf(18565));
            if (!match.Success)
                return null;
            string[] items = value.Split(new char[1] { '.' }, StringSplitOptions.RemoveEmptyEntries);

			return Enumerable.ToArray(Enumerable.Select(items, (string e) => Convert.ToUInt32(e)));
		}

		/// <summary>
		/// Removes all non-printable characters from a string
		/// </summary>
		/// <param name="sourceString">String to be sanitized</param>
		/// <returns>Santized string</returns>
		public static string ExtractNumericPart(string sourceString)
        {
			string sanitizedString = string.Empty;
			if (!string.IsNullOrEmpty(sourceString))
			{
				Regex re = new Regex(StringTable.c85148a9403e6ab94c72458cb0bc361bf(18604), RegexOptions.Compiled);
				sanitizedString = re.Replace(sourceString, "");
				sanitizedString = sanitizedString.Trim();
				if (string.IsNullOrEmpty(sanitizedString))
				{
					Match match = Regex.Match(sourceString, StringTable.c85148a9403e6ab94c72458cb0bc361bf(19218), RegexOptions.Compiled);
					if (match.Success)
					{
						sanitizedString = match.Value;
					}
				}
			}
			return sanitizedString;
        }

		/// <summary>
		/// Finds the next occurrence of a string within another string
		/// </summary>
		/// <param name="input">Select a string to search within</param>
		/// <param name="value">String to search for</param>
		/// <returns>The next occurrence of the given search string within the given base string</returns>
        public static long? IndexOfOrNull(string input, string value)
		{
			return IndexOfOrNull(0, input, value);
		}

		/// <summary>
		/// Finds the next occurrence of a string within another string starting at a specified location
		/// </summary>
		/// <param name="offset">Index to start searching</param>
		/// <param name="input">Select a string to search within</param>
		/// <param name="value">String to search for</param>
		/// <returns>The next occurrence of the given search string within the given base string</returns>
		public static long? IndexOfOrNull(int offset, string input, string value)
        {
			if (input == null || value == null)
            {
				return null;
            }

			if (input.Length == 0 || value.Length == 0)
            {
				return 0;
            }

            return input.IndexOf(value, offset, StringComparison.Ordinal) + 1;
        }

		/// <summary>
		/// Gets the prefix of a string up to a specified length.  If the specified is more than the string
		/// then the entire string is used.
		/// </summary>
		/// <param name="input">String to take the prefix from</param>
		/// <param name="length">Max length of the prefix</param>
		/// <returns>First "length" characters of the given base string</returns>
		public static string Left(string input, int length)
        {
			return Mid(input, 1, length);
        }

		/// <summary>
		/// Extract the rest of a string starting at a specified offset (does not over-read).
		/// </summary>
		/// <param name="input">String to extract the portion from</param>
		/// <param name="offset">Starting location for the extraction</param>
		/// <returns>A portion of the input string</returns>
		public static string Mid(string input, int offset)
        {
			if (input == null)
			{
				return null;
			}
			else if (offset > input.Length)
			{ 
				return string.Empty;
			}
			else
			{
				return input.Substring(offset - 1);
			}
		}

		/// <summary>
		/// Extract a portion of a string starting at a specified offset and of the specified length (does not over-read).
		/// </summary>
		/// <param name="input">String to extract the portion from</param>
		/// <param name="offset">Starting location for the extraction</param>
		/// <param name="length">Maximum length of the extracted string</param>
		/// <returns>A portion of the input string</returns>
		public static string Mid(string input, int offset, int length)
        {
			if (input == null)
            {
				return null;
            }

			var maxLength = input.Length;

			if (offset > maxLength)
            {
				return string.Empty;
            }
			else if ((offset - 1) + length > maxLength)
            {
				return Mid(input, offset);
            }
			else
            {
					return input.Substring(offset - 1, length);
            }			
		}

		/// <summary>
		/// Gets the suffix of a string up to a specified length.  If the specified is more than the string
		/// then the entire string is used.
		/// </summary>
		/// <param name="input">String to take the suffix from</param>
		/// <param name="length">Max length of the suffix</param>
		/// <returns>Last "length" characters of the given base string</returns>
		public static string Right(string input, int length)
		{
			if (input == null)
			{
				return null;
			}

			if (length == 0)
			{
				return string.Empty;
			}

			var maxLength = input.Length;
			var difference = maxLength - length;

			if (difference > 0)
			{
				return input.Substring(difference);
			}
			else
			{
				return input;
			}			
		}

		public static string ToTitleCase(string raw)
        {
			if (!string.IsNullOrWhiteSpace(raw))
			{
				TextInfo myTI = Thread.CurrentThread.CurrentCulture.TextInfo; // can be set to another culture if needed

				return myTI.ToTitleCase(raw.ToLower());
			}
			else
            {
				return raw;
            }
		}

		public static int ParseIntOrZero(string num)
        {
			int parsedInt;

			if (String.IsNullOrWhiteSpace(num) || (!int.TryParse(num, out parsedInt)))
            {
				return 0;
            }
            else
            {
				return parsedInt;
            }
		}

		public static string NormalizeInt(string num)
		{
			int parsedInt;

			if (String.IsNullOrWhiteSpace(num) || (!int.TryParse(num, out parsedInt)))
			{
				return string.Empty;
			}
			else
			{
				return parsedInt.ToString();
			}
		}
	}
}

/*
 * General string helpers: null-aware tests and defaults, transforms that run a delegate only for
 * suitable input, regex shortcuts, version extraction, shortening and truncation, stream
 * conversion and partial masking for logs. Many of them return null or a default for null input.
 * Contains, the regex helpers, ShrinkString, ToDebugString and ToStream expect a non-null value.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace IXMEBEX.Edge.Common
{
	public static class StringExtensions
	{
		public static string Join<T>(this IEnumerable<T> source, string separator)
		{
			return source == null ? null : string.Join(separator, source);
		}

		public static bool IsNullOrEmpty(this string value)
		{
			return string.IsNullOrEmpty(value);
		}

		public static bool IsNullOrWhiteSpace(this string value)
		{
			return string.IsNullOrWhiteSpace(value);
		}

		/// <summary>
		/// Runs the delegate only when the value has a non-whitespace character; otherwise it
		/// returns the value unchanged, whether null, empty or blank.
		/// </summary>
		public static string IfNotNullOrWhitespace(this string value, Func<string, string> result)
		{
			return !value.IsNullOrWhiteSpace() ? result(value) : value;
		}

		public static string IfNotNullOrEmpty(this string value, Func<string, string> result)
		{
			return !value.IsNullOrEmpty() ? result(value) : value;
		}

		public static string IfNotNull(this string value, Func<string, string> result)
		{
			return value != null ? result(value) : null;
		}

		public static string DefaultIfNullOrWhitespace(this string value, string valueIfNullOrWhitespace)
		{
			return value.IsNullOrWhiteSpace() ? valueIfNullOrWhitespace : value;
		}

		public static string DefaultIfNullOrEmpty(this string value, string valueIfNullOrEmpty)
		{
			return value.IsNullOrEmpty() ? valueIfNullOrEmpty : value;
		}

		/// <summary>
		/// Blank input becomes null, so "  " and null both give null, while " a " gives "a".
		/// </summary>
		public static string TrimToNull(this string value)
		{
			return value.IsNullOrWhiteSpace() ? null : value.Trim();
		}

		/// <summary>
		/// An empty substring always gives true, since IndexOf returns 0.
		/// </summary>
		public static bool Contains(this string value, string substring, StringComparison comparisonType)
		{
			return value.IndexOf(substring, comparisonType) >= 0;
		}

		/// <summary>
		/// Wraps the fixed default in a delegate and forwards to the overload below.
		/// </summary>
		public static T IfRegexMatch<T>(this string value, string pattern, Func<string, Match, T> result, T defaultResult)
		{
			return value.IfRegexMatch(pattern, result, s => defaultResult);
		}

		/// <summary>
		/// Only the first match is tested; the delegate receives the original string and that
		/// match.
		/// </summary>
		public static T IfRegexMatch<T>(this string value, string pattern, Func<string, Match, T> result, Func<string, T> noMatchResult)
		{
			var match = Regex.Match(value, pattern);

			return match.Success ? result(value, match) : noMatchResult(value);
		}

		public static string RegexReplace(this string value, string pattern, string replacement, RegexOptions options = RegexOptions.None)
		{
			return Regex.Replace(value, pattern, replacement, options);
		}

		/// <summary>
		/// Matches digits followed by one or more dot-and-digits groups, so "7" alone never matches
		/// while "fw 2.10.3" gives 2.10.3.
		/// </summary>
		private static readonly Regex _versionRegex = new Regex(@"\d+(\.\d+)+", RegexOptions.Compiled);

		public static Version ExtractVersionNumber(this string value)
		{
			if (string.IsNullOrWhiteSpace(value))
			{
				return null;
			}

			var match = _versionRegex.Match(value);

			// Version.Parse throws for a match with more than four parts, such as "1.2.3.4.5", or
			// for a part beyond int range.
			return match.Success ? Version.Parse(match.Value) : null;
		}

		/// <summary>
		/// Keeps (maxLength / 2) - 1 characters from each end, joined by two dots. A 20-character
		/// string with the default 16 keeps 7 + 7, giving 16 characters. maxLength must be at least
		/// 2.
		/// </summary>
		public static string ShrinkString(this string str, int maxLength = 16)
		{
			if (str.Length <= maxLength)
			{
				return str;
			}

			var lengthOfEachEnd = (maxLength / 2) - 1;

			var start = str.Substring(0, lengthOfEachEnd);
			var end = str.Substring(str.Length - lengthOfEachEnd);

			return $"{start}..{end}";
		}

		public static string ToDebugString<TKey, TValue>(this IDictionary<TKey, TValue> dictionary)
		{
			// Formats pairs as "{ a=1, b=2 }" in the dictionary's enumeration order.
			return "{ " + string.Join(", ", dictionary.Select(kv => kv.Key + "=" + kv.Value).ToArray()) + " }";
		}

		/// <summary>
		/// The suffix is added after the cut, so the result can be longer than maxLength, e.g.
		/// "abcdef" with 3 and "..." gives "abc...".
		/// </summary>
		public static string Truncate(this string str, int maxLength, string truncatedSuffix = null)
		{
			if (str != null && str.Length > maxLength)
			{
				return str.Substring(0, maxLength) + (truncatedSuffix ?? string.Empty);
			}

			return str;
		}
		
		public static MemoryStream ToStream(this string value)
		{
			return value.ToStream(Encoding.UTF8);
		}

		/// <summary>
		/// The stream holds the encoded bytes with no byte order mark, positioned at the start.
		/// </summary>
		public static MemoryStream ToStream(this string value, Encoding encoding)
		{
			return new MemoryStream(encoding.GetBytes(value));
		}

		/// <summary>
		///     Replaces every character of the value string except the first 2 and the last 2 with the placeholder, making the
		///     parameter slightly more secure as credentials in log files. If the string is less than seven characters long, every
		///     character is replaced with the placeholder value.
		/// </summary>
		public static string PartlyCensor(this string value, char placeholder = '*')
		{
			// Null and empty input both give an empty string.
			if (string.IsNullOrEmpty(value))
			{
				return String.Empty;
			}

			// show the first two and last two characters
			if (value.Length >= 7)
			{
				// For example, "secret12" (8 characters) becomes "se****12".
				return value.Substring(0, 2)
					+ new string(placeholder, value.Length - 4)
					+ value.Substring(value.Length - 2);
			}

			return new String(placeholder, value.Length);
		}
	}
}

/*
 * Pairs a character encoding, UTF-8 unless set, with an optional map of encoding overrides, and
 * compares instances by both values.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace IXMEBEX.Edge.Common.Models
{
	public class LocalEncoding : IEquatable<LocalEncoding>
	{
		public Dictionary<string, string> EncodingOverride { get; set; }
		public Encoding CharacterEncoding { get; set; } = Encoding.UTF8;

		/// <summary>
		/// Prints the encoding's header name, adding the override count when a map is present, e.g.
		/// "utf-8 (+3 overrides)".
		/// </summary>
		public override string ToString()
		{
			if (EncodingOverride == null)
			{
				return CharacterEncoding.HeaderName;
			}

			return $"{CharacterEncoding.HeaderName} (+{EncodingOverride.Count} overrides)";
		}

		public override bool Equals(object obj)
		{
			var encoding = obj as LocalEncoding;
			return encoding != null ? Equals(encoding) : false;
		}

		/// <summary>
		/// The default comparer for Dictionary uses reference equality, so two maps with the same
		/// entries match only if they are the same instance.
		/// </summary>
		public bool Equals(LocalEncoding other)
		{
			return other != null &&
				   EqualityComparer<Dictionary<string, string>>.Default.Equals(EncodingOverride, other.EncodingOverride) &&
				   EqualityComparer<Encoding>.Default.Equals(CharacterEncoding, other.CharacterEncoding);
		}

		public override int GetHashCode()
		{
			var hashCode = 428889709;
			hashCode = hashCode * -1521134295 + EqualityComparer<Dictionary<string, string>>.Default.GetHashCode(EncodingOverride);
			hashCode = hashCode * -1521134295 + EqualityComparer<Encoding>.Default.GetHashCode(CharacterEncoding);
			return hashCode;
		}
	}
}

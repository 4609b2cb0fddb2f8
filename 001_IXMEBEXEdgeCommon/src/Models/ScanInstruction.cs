/*
 * Identifies one scan target by id and interval. Equality and hashing use both values, and the
 * parameterless form uses an empty id with the default interval.
 */
using System;
using IXMEBEX.Edge.Common.ModelDefinitions;

namespace IXMEBEX.Edge.Common.Models
{
	public class ScanInstruction : IEquatable<ScanInstruction>
	{
		public ScanInstruction() : this(string.Empty, ScanIntervals.Default_0_5_24_Hours) { }

		public ScanInstruction(string id, ScanIntervals interval = ScanIntervals.Default_0_5_24_Hours)
		{
			Id = id;
			Interval = interval;
		}

		public string Id { get; set; }
		public ScanIntervals Interval { get; set; }

		public bool Equals(ScanInstruction other)
		{
			// When other is null, the non-nullable Interval is compared with a lifted null, which
			// gives false.
			return Id == other?.Id && Interval == other?.Interval;
		}

		public override int GetHashCode()
		{
			var hashInterval = Interval;
			var hashId = Id?.GetHashCode() ?? 0;
			return hashId ^ hashInterval.GetHashCode();
		}

		public override string ToString() => $"{Id} ({Interval})";
	}
}

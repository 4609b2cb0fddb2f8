/*
 * Holds one MIB column entry whose row and column are fixed at construction, while level, group,
 * tolerance and OID stay writable. The full constructor chains to the shorter one, which passes
 * name and state to MeterValueBase, and then sets tag, OID and tolerance. Equality compares every
 * field but matches tolerance loosely.
 */
using System;
using PFValueState = IXMEBEX.Fallback.PELRARIO.Common.PFValueState;

namespace DataConversion
{
    internal class MibEntry : MeterValueBase
    {
        public readonly Int32 RowIndex;

        public readonly Int32 ColumnIndex;

        public Int32 Level;

        public Int32 Group;

        public Double Tolerance;

        /// <summary>
        /// Stays Slot.ptAny unless the full constructor sets it.
        /// </summary>
        public Slot EntryOid = Slot.ptAny;

        public MibEntry()
        {
        }

        public MibEntry(Slot entryOid, Int32 rowIndex, Int32 columnIndex, double tolerance, String name, String tag, Int32 level, Int32 group, PFValueState.Enum state)
            : this(rowIndex, columnIndex, name, level, group, state)
        {
            this.Tag = tag;
            this.EntryOid = entryOid;
            this.Tolerance = tolerance;
        }

        public MibEntry(Int32 rowIndex, Int32 columnIndex, String name, Int32 level, Int32 group, PFValueState.Enum state)
            : base(name, state)
        {
            this.RowIndex = rowIndex;
            this.ColumnIndex = columnIndex;
            this.Level = level;
            this.Group = group;
        }

        public override bool Equals(Object obj)
        {
            var other = obj as MibEntry;

            if (other == null)
            {
                return false;
            }

            // Tolerances count as equal within 0.01, so 1.000 and 1.005 match but 1.00 and 1.02 do
            // not.
            return (EntryOid == other.EntryOid) && (Name == other.Name) && (Tag == other.Tag) && (RowIndex == other.RowIndex) && (ColumnIndex == other.ColumnIndex)
                   && (Level == other.Level) && (Group == other.Group)
                   && (Math.Abs(Tolerance - other.Tolerance) < 0.01) && (ValueState == other.ValueState);
        }

        public override int GetHashCode()
        {
            // Uses only row and column, which Equals also requires to match, so equal entries
            // always hash alike; row 3 and column 4 give 7.
            return RowIndex.GetHashCode() + ColumnIndex.GetHashCode();
        }

        public override string ToString()
        {
            return $"{Tag} | {RowIndex} | {ColumnIndex} | { Name} | {Level} | {Group} | {ValueState} | {Tolerance} | {EntryOid} ";
        }
    }
}

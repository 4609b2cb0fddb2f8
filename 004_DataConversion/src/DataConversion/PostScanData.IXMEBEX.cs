/*
 * Reads two SNMP tables from a device and turns their rows into slot-based records. GetEntries
 * walks one table with a bulk request and fetches a label for each row by a separate single Get.
 * ReadLabels walks a second table and keeps only rows whose slot falls in a fixed range. Both
 * methods pull a numeric index out of each returned OID with a regex built from the same base OID
 * they walk. They then use the shared private helpers to map that index to a Slot, a display name
 * and an interface kind.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;

namespace DataConversion
{
    internal class SnmpScanner : SnmpMibCollection
    {
        #region Fields

        // ReSharper disable once InconsistentNaming
        private static readonly AppendedLogger _logger;

        /// <summary>
        /// Built once in the static constructor; the pattern embeds the base OID that GetEntries
        /// walks, so only OIDs under that subtree can match.
        /// </summary>
        private static readonly Regex _entryOidRegex;

        private static readonly Regex _labelOidRegex;

        #endregion

        #region Constructors & Finalizer

        static SnmpScanner()
        {
            _logger = AppendedLogger.GetLogger(StringTable.GetString(17715));

            // Each pattern is a prefix, then the walked base OID with one substring replaced by
            // another, then a suffix; changing a walked OID without changing its pattern here
            // makes every row fail the match and be skipped.
            _entryOidRegex = new Regex(StringTable.GetString(17176) + StringTable.GetString(17758).Replace(StringTable.GetString(17179), StringTable.GetString(17182)) + StringTable.GetString(17825));

            _labelOidRegex = new Regex(StringTable.GetString(17176) + StringTable.GetString(17842).Replace(StringTable.GetString(17179), StringTable.GetString(17182)) + StringTable.GetString(17825));
        }

        /// <summary>
        /// The community defaults to "public", the conventional SNMP read community, and is passed
        /// unchanged to the base class.
        /// </summary>
        public SnmpScanner(String ipAddress, bool verbose, IIxmebex4Snmp snmp, String community = "public") : base(ipAddress, verbose, snmp, community)
        {
        }
        #endregion

        #region Methods

        /// <summary>
        /// Lazily yields entries, so each SNMP Get for a label runs only as the caller enumerates.
        /// </summary>
        public override IEnumerable<MibEntry> GetEntries()
        {
            MibResults mibResults = Snmp.GetBulk(StringTable.GetString(17758), Community, EmbeddedDataReader.ReadInt32(5796) != 0);

            foreach (MibResult mibResult in mibResults)
            {
                // Rows continue only when IsValueMissing returns true, and the same test gates the
                // label result below.
                if (mibResult.OidString == null ||
                    !IsValueMissing(mibResult))
                {
                    continue;
                }

                // Rows whose returned value is not an integer are dropped before any OID parsing.
                if (!int.TryParse(mibResult.ReturnedValue, out int entryValue))
                {
                    continue;
                }

                Match oidMatch = _entryOidRegex.Match(mibResult.OidString);

                // The match must have exactly the expected group count, and the chosen group must
                // parse as an integer index; otherwise the row is skipped.
                if (!oidMatch.Success ||
                    oidMatch.Groups.Count != EmbeddedDataReader.ReadInt32(5804) ||
                    !int.TryParse(oidMatch.Groups[EmbeddedDataReader.ReadInt32(5808)].Value, out int entryIndex))
                {
                    continue;
                }

                // A row whose value equals this configured number is logged with the group name
                // and index and produces no entry.
                if (entryValue == EmbeddedDataReader.ReadInt32(5812))
                {
                    string[] logArguments = new string[EmbeddedDataReader.ReadInt32(5816)];
                    logArguments[EmbeddedDataReader.ReadInt32(5820)] = GroupName;
                    logArguments[EmbeddedDataReader.ReadInt32(5824)] = entryIndex.ToString();

                    _logger.Info(StringTable.GetString(20624), logArguments);

                    continue;
                }

                // The label stays empty when the Get fails the IsValueMissing check or returns
                // blank text, and the entry is still yielded.
                string label = string.Empty;

                string labelOid = string.Format(StringTable.GetString(19947), StringTable.GetString(20764), entryIndex);

                MibResult labelMibResult = Snmp.Get(labelOid, Community, EmbeddedDataReader.ReadInt32(5828) != 0);

                if (IsValueMissing(labelMibResult) &&
                    !HelperExtensions.IsNullOrWhiteSpace(labelMibResult.ReturnedValue))
                {
                    label = labelMibResult.ReturnedValue;
                }

                // Rows whose mapped slot equals default(Slot), or whose slot has no name, are
                // dropped.
                Slot slot = ToSlot(entryIndex, IsEnabled);

                if (slot == default(Slot))
                {
                    continue;
                }

                string slotName = GetSlotName(slot);

                if (HelperExtensions.IsNullOrWhiteSpace(slotName))
                {
                    continue;
                }

                PfValueScanner.InterfaceKind interfaceKind = GetInterfaceKind(slot);

                // entryValue is passed in two argument positions; the other numeric arguments come
                // from embedded data.
                yield return new MibEntry(slot, (int)interfaceKind, EmbeddedDataReader.ReadInt32(5832), entryValue, slotName, label, entryValue, EmbeddedDataReader.ReadInt32(5836), (PFValueState.Enum)EmbeddedDataReader.ReadInt32(5840));
            }
        }

        /// <summary>
        /// Same filtering as GetEntries, but with no value parsing and no per-row Get.
        /// </summary>
        public IEnumerable<LabelRecord> ReadLabels()
        {
            MibResults mibResults = Snmp.GetBulk(StringTable.GetString(17842), Community, EmbeddedDataReader.ReadInt32(5900) != 0);

            foreach (MibResult mibResult in mibResults)
            {
                if (mibResult.OidString == null ||
                    !IsValueMissing(mibResult))
                {
                    continue;
                }

                Match oidMatch = _labelOidRegex.Match(mibResult.OidString);

                if (!oidMatch.Success ||
                    oidMatch.Groups.Count != EmbeddedDataReader.ReadInt32(5908) ||
                    !int.TryParse(oidMatch.Groups[EmbeddedDataReader.ReadInt32(5912)].Value, out int labelIndex))
                {
                    continue;
                }

                Slot slot = ToSlot(labelIndex, IsEnabled);

                // The range is inclusive at both ends: a start of 10 with a span of 3 accepts
                // slots 10 to 13.
                int firstLabelSlot = EmbeddedDataReader.ReadInt32(5916);
                int lastLabelSlot = firstLabelSlot + EmbeddedDataReader.ReadInt32(5920);

                if (slot == default(Slot) ||
                    (int)slot < firstLabelSlot ||
                    (int)slot > lastLabelSlot)
                {
                    continue;
                }

                // The prefix is concatenated with the slot name; a null name leaves only the
                // prefix.
                yield return new LabelRecord(StringTable.GetString(20831) + GetSlotName(slot), mibResult);
            }
        }

        /// <summary>
        /// Both callers pass IsEnabled, so the default of true applies only to other callers.
        /// </summary>
        private static Slot ToSlot(int index, bool enabled = true)
        {
            // When enabled, indices are read as offsets from a base: offsets 0 to 4 map to five
            // configured slots, and any other offset, including negative ones, gets the fallback
            // slot.
            if (enabled)
            {
                switch (index - EmbeddedDataReader.ReadInt32(2504))
                {
                    case 0:
                        return (Slot)EmbeddedDataReader.ReadInt32(2508);
                    case 1:
                        return (Slot)EmbeddedDataReader.ReadInt32(2512);
                    case 2:
                        return (Slot)EmbeddedDataReader.ReadInt32(2516);
                    case 3:
                        return (Slot)EmbeddedDataReader.ReadInt32(2520);
                    case 4:
                        return (Slot)EmbeddedDataReader.ReadInt32(2524);
                    default:
                        return (Slot)EmbeddedDataReader.ReadInt32(2544);
                }
            }

            // When disabled, only two specific indices map to a slot, and every other index gets
            // the same fallback.
            if (index == EmbeddedDataReader.ReadInt32(2528))
            {
                return (Slot)EmbeddedDataReader.ReadInt32(2536);
            }

            if (index == EmbeddedDataReader.ReadInt32(2532))
            {
                return (Slot)EmbeddedDataReader.ReadInt32(2540);
            }

            return (Slot)EmbeddedDataReader.ReadInt32(2544);
        }

        private static string GetSlotName(Slot slot)
        {
            // Offsets 0 to 3 from a base slot get four names, and one further slot value gets a
            // fifth.
            switch ((int)slot - EmbeddedDataReader.ReadInt32(2548))
            {
                case 0:
                    return StringTable.GetString(11240);
                case 1:
                    return StringTable.GetString(11304);
                case 2:
                    return StringTable.GetString(11313);
                case 3:
                    return StringTable.GetString(11335);
            }

            if ((int)slot == EmbeddedDataReader.ReadInt32(2552))
            {
                return StringTable.GetString(15677);
            }

            // Null signals an unnamed slot; GetEntries treats it as blank and skips the row.
            return null;
        }

        private static PfValueScanner.InterfaceKind GetInterfaceKind(Slot slot)
        {
            int firstSlot = EmbeddedDataReader.ReadInt32(2556);
            int lastSlot = firstSlot + EmbeddedDataReader.ReadInt32(2560);

            // Slots in this inclusive range share one kind, a single other slot gets a second
            // kind, and everything else gets a third.
            if ((int)slot >= firstSlot && (int)slot <= lastSlot)
            {
                return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2568);
            }

            if ((int)slot == EmbeddedDataReader.ReadInt32(2564))
            {
                return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2572);
            }

            return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2576);
        }
        #endregion
    }
}

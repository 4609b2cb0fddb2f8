/*
 * Reads printer supply data over SNMP and turns it into MibEntry records that carry a slot,
 * display name, level, capacity and status. GetEntries wraps GetFallbackEntries, which first
 * yields a PfValueScanner's entries with their slot and name remapped, then, unless a group-name
 * screen stops it, appends GetBulkEntries. GetBulkEntries walks each UsageIndex with one GetBulk
 * call, then issues per-row Get calls for capacity, type, description and status. The static
 * helpers turn usage, colour and description text into slots, names, interface kinds and status
 * codes. All three enumerators are lazy, so no SNMP request is sent until the caller enumerates.
 */
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
namespace DataConversion
{
	/// <summary>
	/// Gets Snmp, Community, GroupName and IsEnabled from SnmpMibCollection; every SNMP call here
	/// goes through that shared client and community string.
	/// </summary>
	internal class SnmpSupplyReader : SnmpMibCollection
	{
		/// <summary>
		/// Members run 0 to 6 in declared order, and Map matches parsed OID row numbers against
		/// these values, so row 1 gives Black and row 6 gives Clear.
		/// </summary>
		private enum ColorIndex
		{
			None,
			Black,
			Cyan,
			Magenta,
			Yellow,
			White,
			Clear
		}

		/// <summary>
		/// Each numeric value is formatted into the bulk OID in GetBulkEntries, so changing a
		/// number changes which SNMP table is queried; Unknown is skipped there.
		/// </summary>
		private enum UsageIndex
		{
			Unknown = 0,
			Toner = 3,
			Drum = 4,
			Belt = 5,
			Fuser = 6,
			Oil = 7,
			WasteToner = 8,
			Stapler = 9,
			Puncher = 10,
			AntiStaticBrush = 11,
			PattingRoller = 12
		}

		private enum SupplyField
		{
			Description = 2,
			Current = 3,
			Capacity = 4,
			Type = 5,
			Level = 6
		}

		private static readonly AppendedLogger m_logger = AppendedLogger.GetLogger("Ixmebex4SnmpCapacities");

		/// <summary>
		/// Case-insensitive patterns that GetSlot(string) tries against a description; the first
		/// one that matches decides the slot, so "Toner Cartridge Cyan" matches the Toner/Cyan
		/// pattern and becomes Slot11.
		/// </summary>
		private static readonly Dictionary<UsageIndex, Dictionary<ColorIndex, string>> consumableRegexMapping = new Dictionary<UsageIndex, Dictionary<ColorIndex, string>>
		{
			{
				UsageIndex.Toner,
				new Dictionary<ColorIndex, string>
				{
					{
						ColorIndex.Black,
						"toner.*(cartridge|mode|container).*\\s(true)?black"
					},
					{
						ColorIndex.Cyan,
						"toner.*(cartridge|mode|container).*cyan"
					},
					{
						ColorIndex.Magenta,
						"toner.*(cartridge|mode|container).*magenta"
					},
					{
						ColorIndex.Yellow,
						"toner.*(cartridge|mode|container).*yellow"
					},
					{
						ColorIndex.White,
						"toner.*(cartridge|mode|container).*white"
					},
					{
						ColorIndex.Clear,
						"toner.*(cartridge|mode|container).*clear"
					}
				}
			},
			{
				UsageIndex.Drum,
				new Dictionary<ColorIndex, string>
				{
					{
						ColorIndex.Black,
						"drum.*(cartridge|unit).*black"
					},
					{
						ColorIndex.Cyan,
						"drum.*(cartridge|unit).*cyan"
					},
					{
						ColorIndex.Magenta,
						"drum.*(cartridge|unit).*magenta"
					},
					{
						ColorIndex.Yellow,
						"drum.*(cartridge|unit).*yellow"
					},
					{
						ColorIndex.White,
						StringTable.Get(16717)
					},
					{
						ColorIndex.Clear,
						StringTable.Get(16794)
					}
				}
			},
			{
				(UsageIndex)EmbeddedDataReader.ReadInt32(2368),
				new Dictionary<ColorIndex, string>
				{
					{
						(ColorIndex)EmbeddedDataReader.ReadInt32(2372),
						StringTable.Get(16871)
					}
				}
			},
			{
				(UsageIndex)EmbeddedDataReader.ReadInt32(2376),
				new Dictionary<ColorIndex, string>
				{
					{
						(ColorIndex)EmbeddedDataReader.ReadInt32(2380),
						StringTable.Get(16952)
					}
				}
			},
			{
				(UsageIndex)EmbeddedDataReader.ReadInt32(2384),
				new Dictionary<ColorIndex, string>
				{
					{
						(ColorIndex)EmbeddedDataReader.ReadInt32(2388),
						StringTable.Get(17007)
					}
				}
			}
		};

		/// <summary>
		/// Passes everything to the base; the community string defaults to "public" when none is
		/// given.
		/// </summary>
		internal SnmpSupplyReader(string ip, bool legacySnmpV1, IIxmebex4Snmp snmp, string communityString = "public")
			: base(ip, legacySnmpV1, snmp, communityString)
		{
		}

		/// <summary>
		/// Post-processes the combined fallback and bulk entries: drops some and fills in Tolerance
		/// on the rest.
		/// </summary>
		public override IEnumerable<MibEntry> GetEntries()
		{
			foreach (MibEntry entry in GetFallbackEntries())
			{
				// An entry whose Level equals the configured value is logged with the group and
				// entry name and is not yielded.
				if (entry.Level == EmbeddedDataReader.ReadInt32(5708))
				{
					m_logger.Info(StringTable.Get(20311), new string[] { GroupName, entry.Name });
					continue;
				}
				// Tolerance is only set when Group is above the threshold and not below Level, so
				// the ratio never exceeds 1; for example Level 30 and Group 120 give 0.25 before
				// scaling and rounding.
				if (entry.Group > EmbeddedDataReader.ReadInt32(5724) && entry.Group >= entry.Level)
				{
					double ratio = (double)entry.Level / (double)entry.Group;
					entry.Tolerance = Math.Round(ratio * EmbeddedDataReader.ReadDouble(5728), EmbeddedDataReader.ReadInt32(5736));
				}
				yield return entry;
			}
		}

		/// <summary>
		/// Yields the scanner's entries first and the bulk-walk entries after them, so callers see
		/// scanner rows ahead of bulk rows.
		/// </summary>
		private IEnumerable<MibEntry> GetFallbackEntries()
		{
			PfValueScanner scanner = new PfValueScanner(GroupName, IsEnabled, Snmp, Community);
			foreach (MibEntry entry in scanner.GetEntries())
			{
				// Rows at this index are dropped only when the group name passes ScreenSetTwo.
				if (entry.RowIndex == EmbeddedDataReader.ReadInt32(5372) && TextScreener.ScreenSetTwo(GroupName))
				{
					continue;
				}
				// A zero Group at this column and one of two rows is given a fixed Group, which
				// lets GetEntries compute a Tolerance for it.
				if (entry.Group == 0 && entry.ColumnIndex == EmbeddedDataReader.ReadInt32(5376))
				{
					if (entry.RowIndex == EmbeddedDataReader.ReadInt32(5380) || entry.RowIndex == EmbeddedDataReader.ReadInt32(5384))
					{
						entry.Group = EmbeddedDataReader.ReadInt32(5388);
					}
				}
				// Entries whose slot equals this value get their slot derived again from their
				// Name through the regex table.
				if ((int)entry.EntryOid == EmbeddedDataReader.ReadInt32(5392))
				{
					entry.EntryOid = GetSlot(entry.Name);
				}
				// Slots that GetSlotName does not list keep their own name, trimmed.
				entry.Name = GetSlotName(entry.EntryOid, entry.Name);
				yield return entry;
			}
			// For screened groups the bulk walk is skipped entirely, so only scanner entries are
			// returned.
			if (TextScreener.ScreenSetThree(GroupName))
			{
				yield break;
			}
			foreach (MibEntry entry in GetBulkEntries())
			{
				yield return entry;
			}
		}

		/// <summary>
		/// For each usage type, walks the level column with GetBulk and builds one MibEntry per
		/// returned row, fetching capacity, type, description and status for that row with separate
		/// Get calls.
		/// </summary>
		private IEnumerable<MibEntry> GetBulkEntries()
		{
			// Computed once because it depends only on GroupName, not on the usage type.
			bool screened = TextScreener.ScreenSetFour(GroupName);
			foreach (UsageIndex usageIndex in Enum.GetValues(typeof(UsageIndex)))
			{
				if (usageIndex == UsageIndex.Unknown)
				{
					continue;
				}
				if ((int)usageIndex == EmbeddedDataReader.ReadInt32(5492) && TextScreener.ScreenSetTwo(GroupName))
				{
					continue;
				}
				// The base OID embeds the numeric usage value; each column OID below appends a
				// configured column number to it.
				string mibString = string.Format(StringTable.Get(20217), StringTable.Get(20240), (int)usageIndex);
				string supplyDescriptionMibString = string.Format(StringTable.Get(19947), mibString, EmbeddedDataReader.ReadInt32(5496));
				string supplyIndexMibString = string.Format(StringTable.Get(19947), mibString, EmbeddedDataReader.ReadInt32(5500));
				string supplyMaxLevelMibString = string.Format(StringTable.Get(19947), mibString, EmbeddedDataReader.ReadInt32(5504));
				string supplyStatusMibString = string.Format(StringTable.Get(19947), mibString, EmbeddedDataReader.ReadInt32(5508));
				string supplyTypeMibString = string.Format(StringTable.Get(19947), mibString, EmbeddedDataReader.ReadInt32(5512));
				MibResults levelResults = Snmp.GetBulk(supplyIndexMibString, Community, EmbeddedDataReader.ReadInt32(5516) != 0);
				foreach (MibResult item in levelResults)
				{
					if (!IsValueMissing(item))
					{
						continue;
					}
					// Rows whose value is not an integer produce no entry.
					if (!int.TryParse(item.ReturnedValue, out int level))
					{
						continue;
					}
					// Defaults kept when the OID is null or its row number cannot be parsed.
					int currentIndex = EmbeddedDataReader.ReadInt32(5524);
					ColorIndex colorIndex = (ColorIndex)EmbeddedDataReader.ReadInt32(5528);
					if (item.OidString != null)
					{
						// Dots in the OID are escaped so they match literally; the captured group
						// holds the row number, which picks both the per-row OIDs and the colour
						// through Map.
						string pattern = StringTable.Get(17176) + supplyIndexMibString.Replace(".", "\\.") + StringTable.Get(17825);
						Match match = Regex.Match(item.OidString, pattern);
						if (match.Success && match.Groups.Count == EmbeddedDataReader.ReadInt32(5532))
						{
							if (int.TryParse(match.Groups[EmbeddedDataReader.ReadInt32(5536)].Value, out currentIndex))
							{
								colorIndex = Map(currentIndex);
							}
						}
						else
						{
							// An OID that does not fit the pattern gets a configured colour, while
							// currentIndex keeps its default.
							colorIndex = (ColorIndex)EmbeddedDataReader.ReadInt32(5540);
						}
					}
					Slot slot = GetSlot(usageIndex, colorIndex);
					int maxLevel;
					// For matching group names this usage type uses a fixed capacity and sends no
					// capacity query.
					if (GroupName.Contains(StringTable.Get(14863)) && (int)usageIndex == EmbeddedDataReader.ReadInt32(5544))
					{
						maxLevel = EmbeddedDataReader.ReadInt32(5548);
					}
					else
					{
						// At or below the threshold the column OID is queried as is; above it the
						// row number is appended, e.g. row 3 queries the capacity column with ".3"
						// added by the format string.
						string maxOid = currentIndex <= EmbeddedDataReader.ReadInt32(5552) ? supplyMaxLevelMibString : string.Format(StringTable.Get(19947), supplyMaxLevelMibString, currentIndex);
						MibResult maxResult = Snmp.Get(maxOid, Community, EmbeddedDataReader.ReadInt32(5556) != 0);
						if (!IsValueMissing(maxResult))
						{
							continue;
						}
						// A non-numeric capacity, or one not above the configured minimum, drops
						// the row, which also keeps the later maxLevel - level step meaningful.
						if (!int.TryParse(maxResult.ReturnedValue, out maxLevel) || maxLevel <= EmbeddedDataReader.ReadInt32(5560))
						{
							continue;
						}
					}
					bool isConsumable = (int)usageIndex == EmbeddedDataReader.ReadInt32(5564) || (int)usageIndex == EmbeddedDataReader.ReadInt32(5568) || (int)usageIndex == EmbeddedDataReader.ReadInt32(5572) || (int)usageIndex == EmbeddedDataReader.ReadInt32(5576);
					string supplyType;
					// Screened consumables get the same type string that the check at 289 tests
					// for, so they always take the level-conversion path without a type query.
					if (isConsumable && screened)
					{
						supplyType = StringTable.Get(20297);
					}
					else
					{
						string typeOid = currentIndex <= EmbeddedDataReader.ReadInt32(5584) ? supplyTypeMibString : string.Format(StringTable.Get(19947), supplyTypeMibString, currentIndex);
						MibResult typeResult = Snmp.Get(typeOid, Community, EmbeddedDataReader.ReadInt32(5588) != 0);
						supplyType = typeResult.ReturnedValue;
						// One value state is given a substitute type; any other state that is not
						// the accepted one, or a blank type, drops the row.
						if ((int)typeResult.ValueState == EmbeddedDataReader.ReadInt32(5592))
						{
							supplyType = StringTable.Get(20302);
						}
						else if ((int)typeResult.ValueState != EmbeddedDataReader.ReadInt32(5596) || supplyType.IsNullOrWhiteSpace())
						{
							continue;
						}
					}
					// For this type the reported value is turned into the remaining amount:
					// capacity 100 and value 30 give level 70; a value above capacity for the four
					// listed usages gets a fixed level instead.
					if (!supplyType.IsNullOrWhiteSpace() && supplyType.Trim().ToUpper() == StringTable.Get(20297))
					{
						if (level > maxLevel && ((int)usageIndex == EmbeddedDataReader.ReadInt32(5600) || (int)usageIndex == EmbeddedDataReader.ReadInt32(5604) || (int)usageIndex == EmbeddedDataReader.ReadInt32(5608) || (int)usageIndex == EmbeddedDataReader.ReadInt32(5612)))
						{
							level = EmbeddedDataReader.ReadInt32(5616);
						}
						else
						{
							level = maxLevel - level;
						}
					}
					// Stays empty when the description is missing or blank, and GetSlotName then
					// falls back to that empty label for unlisted slots.
					string part_label = string.Empty;
					string descriptionOid = currentIndex <= EmbeddedDataReader.ReadInt32(5620) ? supplyDescriptionMibString : string.Format(StringTable.Get(19947), supplyDescriptionMibString, currentIndex);
					MibResult descriptionResult = Snmp.Get(descriptionOid, Community, EmbeddedDataReader.ReadInt32(5624) != 0);
					if (IsValueMissing(descriptionResult) && !descriptionResult.ReturnedValue.IsNullOrWhiteSpace())
					{
						part_label = descriptionResult.ReturnedValue;
					}
					string partTypeName = GetSlotName(slot, part_label);
					PfValueScanner.InterfaceKind interfaceKind = GetInterfaceKind(usageIndex);
					// Default status, kept when the status query returns nothing usable.
					int status = EmbeddedDataReader.ReadInt32(5628);
					string statusOid = currentIndex <= EmbeddedDataReader.ReadInt32(5632) ? supplyStatusMibString : string.Format(StringTable.Get(19947), supplyStatusMibString, currentIndex);
					MibResult statusResult = Snmp.Get(statusOid, Community, EmbeddedDataReader.ReadInt32(5636) != 0);
					if (IsValueMissing(statusResult) && !statusResult.ReturnedValue.IsNullOrWhiteSpace())
					{
						status = (int)GetStatus(statusResult.ReturnedValue);
					}
					// Tag keeps the raw device description, while the name comes from the slot.
					yield return new MibEntry((int)interfaceKind, status, partTypeName, level, maxLevel, (PFValueState.Enum)EmbeddedDataReader.ReadInt32(5640))
					{
						EntryOid = slot,
						Tag = part_label
					};
				}
			}
		}

		/// <summary>
		/// Linear scan of ColorIndex values; any number without a member, such as 9, gives None,
		/// which GetSlot maps to Slot9 for toner and drum.
		/// </summary>
		private static ColorIndex Map(int colorIndex)
		{
			IEnumerator enumerator = Enum.GetValues(typeof(ColorIndex)).GetEnumerator();
			while (enumerator.MoveNext())
			{
				object current = enumerator.Current;
				if (colorIndex == (int)current)
				{
					return (ColorIndex)current;
				}
			}
			return ColorIndex.None;
		}

		/// <summary>
		/// Returns Slot9 when no pattern matches, and GetSlotName names that slot "Unknown".
		/// </summary>
		private static Slot GetSlot(string mibValue)
		{
			foreach (KeyValuePair<UsageIndex, Dictionary<ColorIndex, string>> item in consumableRegexMapping)
			{
				foreach (KeyValuePair<ColorIndex, string> scpecificMapping in item.Value)
				{
					Match match = Regex.Match(mibValue, scpecificMapping.Value, RegexOptions.IgnoreCase);
					if (match.Success)
					{
						return GetSlot(item.Key, scpecificMapping.Key);
					}
				}
			}
			return Slot.Slot9;
		}

		/// <summary>
		/// Colour matters only for toner and drum; other colours there, including None, break out
		/// to Slot9, and Unknown usage also ends at Slot9.
		/// </summary>
		private static Slot GetSlot(UsageIndex usageIndex, ColorIndex colorIndex)
		{
			switch (usageIndex)
			{
			case UsageIndex.Toner:
				switch (colorIndex)
				{
				case ColorIndex.Black:
					return Slot.Slot10;
				case ColorIndex.Cyan:
					return Slot.Slot11;
				case ColorIndex.Magenta:
					return Slot.Slot12;
				case ColorIndex.Yellow:
					return Slot.Slot13;
				case ColorIndex.White:
					return Slot.Slot14;
				case ColorIndex.Clear:
					return Slot.Slot2;
				}
				break;
			case UsageIndex.Drum:
				switch (colorIndex)
				{
				case ColorIndex.Black:
					return Slot.Slot3;
				case ColorIndex.Cyan:
					return Slot.Slot4;
				case ColorIndex.Magenta:
					return Slot.Slot5;
				case ColorIndex.Yellow:
					return Slot.Slot6;
				case ColorIndex.White:
					return Slot.Slot7;
				case ColorIndex.Clear:
					return Slot.Slot1;
				}
				break;
			case UsageIndex.Belt:
				return Slot.Slot8;
			case UsageIndex.Fuser:
				return Slot.Slot20;
			case UsageIndex.WasteToner:
				return Slot.Slot18;
			case UsageIndex.Oil:
				return Slot.Slot15;
			case UsageIndex.Stapler:
				return Slot.Slot17;
			case UsageIndex.Puncher:
				return Slot.Slot0;
			case UsageIndex.AntiStaticBrush:
				return Slot.Slot16;
			case UsageIndex.PattingRoller:
				return Slot.Slot19;
			}
			return Slot.Slot9;
		}

		/// <summary>
		/// Slots without a case, such as Slot19 for PattingRoller, return the trimmed description
		/// instead of a fixed name.
		/// </summary>
		private static string GetSlotName(Slot slot, string description)
		{
			switch (slot)
			{
			case Slot.Slot9:
				return "Unknown";
			case Slot.Slot10:
				return StringTable.Get(11304);
			case Slot.Slot11:
				return StringTable.Get(11313);
			case Slot.Slot12:
				return StringTable.Get(11335);
			case Slot.Slot13:
				return StringTable.Get(15409);
			case Slot.Slot14:
				return StringTable.Get(15420);
			case Slot.Slot2:
				return StringTable.Get(15431);
			case Slot.Slot3:
				return StringTable.Get(15468);
			case Slot.Slot4:
				return StringTable.Get(15503);
			case Slot.Slot5:
				return StringTable.Get(15544);
			case Slot.Slot6:
				return StringTable.Get(15583);
			case Slot.Slot7:
				return StringTable.Get(15620);
			case Slot.Slot1:
				return StringTable.Get(15657);
			case Slot.Slot8:
				return "Belt_Cleaner";
			case Slot.Slot20:
				return "Fuser";
			case Slot.Slot15:
				return "Oil";
			case Slot.Slot18:
				return "Waste Toner";
			case Slot.Slot17:
				return "Stapler";
			case Slot.Slot0:
				return "Puncher";
			case Slot.Slot16:
				return "Anti_Static_Brush";
			default:
				return description.Trim();
			}
		}

		/// <summary>
		/// Belt, Puncher, AntiStaticBrush and PattingRoller share one kind; Unknown and any
		/// unlisted value take the default.
		/// </summary>
		private static PfValueScanner.InterfaceKind GetInterfaceKind(UsageIndex usageIndex)
		{
			switch (usageIndex)
			{
			case UsageIndex.Toner:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2264);
			case UsageIndex.Drum:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2268);
			case UsageIndex.Fuser:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2272);
			case UsageIndex.Oil:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2276);
			case UsageIndex.WasteToner:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2280);
			case UsageIndex.Stapler:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2284);
			case UsageIndex.Belt:
			case UsageIndex.Puncher:
			case UsageIndex.AntiStaticBrush:
			case UsageIndex.PattingRoller:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2288);
			default:
				return (PfValueScanner.InterfaceKind)EmbeddedDataReader.ReadInt32(2292);
			}
		}

		/// <summary>
		/// Trimming and upper-casing make the match ignore case and surrounding spaces; unmatched
		/// text gets the fallback code, and callers pass only non-blank values.
		/// </summary>
		private static PfValueScanner.SnmpErrorCode GetStatus(string value)
		{
			value = value.Trim().ToUpper();
			if (value == StringTable.Get(15801))
			{
				return (PfValueScanner.SnmpErrorCode)EmbeddedDataReader.ReadInt32(2296);
			}
			if (value == StringTable.Get(15824))
			{
				return (PfValueScanner.SnmpErrorCode)EmbeddedDataReader.ReadInt32(2300);
			}
			if (value == StringTable.Get(15837))
			{
				return (PfValueScanner.SnmpErrorCode)EmbeddedDataReader.ReadInt32(2304);
			}
			return (PfValueScanner.SnmpErrorCode)EmbeddedDataReader.ReadInt32(2308);
		}
	}
}

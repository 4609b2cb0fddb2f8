/*
 * Builds a cache of meter values polled over SNMP and derives totals from them. Initialize fills
 * the cache, either from two bulk reads that are joined by OID or, if the first bulk read is too
 * short, from per-key OID lists. Refresh then clears ValueCache, sums cached entries into
 * intermediate totals and stores each total through GetOrFallback. Every key, array size and slot
 * index comes from EmbeddedDataReader at fixed offsets, so the offsets must stay in step with that
 * data.
 */
using IXMEBEX.Fallback.PELRARIO.Common;
using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;

namespace DataConversion
{
	internal class MeterSnmpPoller : MeterValueCache
	{
		public MeterSnmpPoller(string address, bool enabled, IIxmebex4Snmp snmp, string community = "public")
		: base(address, enabled, snmp, community)
		{
		}

		public override void Refresh()
		{
			// Clearing first means each derived value is rebuilt from the cached entries on every
			// call.
			ValueCache.Clear();

			MeterValue Read(int offset) => this[(MeterKey)EmbeddedDataReader.ReadInt32(offset)];

			MeterValue Unavailable(int stateOffset) => new MeterValue { ValueState = (PFValueState.Enum)EmbeddedDataReader.ReadInt32(stateOffset) };

			// Reads three ints: the key, the candidate array length and the slot that receives the
			// value; for Store(628, …) these are at 628, 632 and 636, so operands start at 640.
			// Every other slot stays null before GetOrFallback.
			MeterValue Store(int offset, MeterValue value)
			{
				var key = (MeterKey)EmbeddedDataReader.ReadInt32(offset);
				var candidates = new MeterValue[EmbeddedDataReader.ReadInt32(offset + 4)];
				candidates[EmbeddedDataReader.ReadInt32(offset + 8)] = value;
				return GetOrFallback(key, candidates);
			}

			// The order matters: baseTotal feeds adjustedTotal and otherTotal, and secondaryTotal
			// feeds extendedTotal.
			var baseTotal = Store(628, MeterValue.Add(MeterValue.Add(Read(640), Read(644)), Read(648)));
			var secondaryTotal = Store(652, MeterValue.Add(MeterValue.Add(Read(664), Read(668)), Read(672)));
			var extendedTotal = Store(676, MeterValue.Add(MeterValue.Add(Read(688), Read(692)), secondaryTotal));
			var adjustedTotal = Store(696, MeterValue.Add(Read(708), baseTotal));
			var singleValue = Store(712, Read(724));
			var pairSum = MeterValue.Add(Read(728), Read(732));

			// When IsEnabled is true, each share stores an empty MeterValue whose ValueState comes
			// from the data instead of the computed total.
			var secondaryShare = Store(736, IsEnabled ? Unavailable(748) : secondaryTotal);
			var extendedShare = Store(752, IsEnabled ? Unavailable(764) : extendedTotal);
			var adjustedShare = Store(768, IsEnabled ? Unavailable(780) : adjustedTotal);

			var grandTotal = Store(784, MeterValue.Add(MeterValue.Add(MeterValue.Add(MeterValue.Add(extendedTotal, adjustedTotal), singleValue), pairSum), secondaryShare));
			var otherTotal = Store(796, MeterValue.Add(MeterValue.Add(MeterValue.Add(MeterValue.Add(Read(808), Read(812)), Read(816)), Read(820)), baseTotal));

			var overallKey = (MeterKey)EmbeddedDataReader.ReadInt32(824);
			var overall = new MeterValue[EmbeddedDataReader.ReadInt32(828)];
			overall[EmbeddedDataReader.ReadInt32(832)] = MeterValue.Add(MeterValue.Add(MeterValue.Add(MeterValue.Add(Read(836), extendedShare), adjustedShare), singleValue), secondaryShare);
			// The overall array gets two filled slots, and the second one is grandTotal less
			// otherTotal only when IsEnabled is true.
			overall[EmbeddedDataReader.ReadInt32(840)] = IsEnabled ? MeterValue.Subtract(grandTotal, otherTotal) : grandTotal;
			GetOrFallback(overallKey, overall);

			// A positive reading at this key returns early, so the last three totals are not
			// stored.
			if (Read(844).IsPositiveReading())
				return;

			Store(848, MeterValue.Add(MeterValue.Add(Read(860), Read(864)), Read(868)));
			Store(872, MeterValue.Add(MeterValue.Add(Read(884), Read(888)), Read(892)));
			Store(896, MeterValue.Add(Read(908), Read(912)));
		}

		public override void Initialize()
		{
			MeterKey KeyAt(int offset) => (MeterKey)EmbeddedDataReader.ReadInt32(offset);

			// Fills only as many slots as textIds are given, with their indices at offset+4,
			// offset+8 and so on. For Oids(920, 5829, 5876), the length is at 920 and the indices
			// are at 924 and 928, so the next key is at 932.
			string[] Oids(int offset, params int[] textIds)
			{
				var oids = new string[EmbeddedDataReader.ReadInt32(offset)];
				for (var i = 0; i < textIds.Length; i++)
					oids[EmbeddedDataReader.ReadInt32(offset + 4 * (i + 1))] = StringTable.Get(textIds[i]);
				return oids;
			}

			LoadFirstValid(KeyAt(916), Oids(920, 5829, 5876));
			LoadFirstValid(KeyAt(932), Oids(936, 5931));
			LoadFirstValid(KeyAt(944), Oids(948, 6008));

			// The second bulk read is tried only when the first returns more rows than the
			// threshold read from the data. If the second read falls short, nothing is loaded by
			// either path.
			var getResults = Snmp.GetBulk(StringTable.Get(6085), StringTable.Get(6144), EmbeddedDataReader.ReadInt32(956) != 0);
			if (getResults != null && getResults.Count > EmbeddedDataReader.ReadInt32(960))
			{
				var valueResults = Snmp.GetBulk(StringTable.Get(6157), StringTable.Get(6144), EmbeddedDataReader.ReadInt32(964) != 0);

				if (valueResults != null && valueResults.Count > EmbeddedDataReader.ReadInt32(968))
				{
					foreach (var result in getResults)
					{
						if (result.OidString != null)
						{
							// Builds the OID to look up in the value results by adding a prefix
							// and removing a substring from the returned OID.
							var adjustedOid = StringTable.Get(6216) + result.OidString.Replace(StringTable.Get(6277), "");

							var adjustedResult = valueResults.ContainsOid(adjustedOid)
								? new MeterValue(valueResults[adjustedOid])
								: new MeterValue { ValueState = (PFValueState.Enum)EmbeddedDataReader.ReadInt32(972) };

							var key = MeterKeyConverter.ParseMeterKey(result.ReturnedValue);

							// A key equal to this data value makes the entry go into NamedValues,
							// keyed by the returned text, and not into the keyed cache.
							if ((int)key == EmbeddedDataReader.ReadInt32(976))
							{
								NamedValues[result.ReturnedValue] = adjustedResult;
							}
							else
							{
								this[key] = adjustedResult;
							}
						}
					}
				}
			}
			else
			{
				LoadFirstValid(KeyAt(980), Oids(984, 6338));
				LoadFirstValid(KeyAt(992), Oids(996, 6411));
				LoadFirstValid(KeyAt(1004), Oids(1008, 6484));
				LoadFirstValid(KeyAt(1016), Oids(1020, 6557));
				LoadFirstValid(KeyAt(1028), Oids(1032, 6630));
				LoadFirstValid(KeyAt(1040), Oids(1044, 6703));
				LoadFirstValid(KeyAt(1052), Oids(1056, 6776));
				LoadFirstValid(KeyAt(1064), Oids(1068, 6849));
				LoadFirstValid(KeyAt(1076), Oids(1080, 6922));
				LoadFirstValid(KeyAt(1088), Oids(1092, 6995));
				LoadFirstValid(KeyAt(1100), Oids(1104, 7068));
				LoadFirstValid(KeyAt(1112), Oids(1116, 7143));
				LoadFirstValid(KeyAt(1124), Oids(1128, 7216));
				LoadFirstValid(KeyAt(1136), Oids(1140, 7289));
				LoadFirstValid(KeyAt(1148), Oids(1152, 7362));
				LoadFirstValid(KeyAt(1160), Oids(1164, 7435));
				LoadFirstValid(KeyAt(1172), Oids(1176, 7508, 7581));
				LoadFirstValid(KeyAt(1188), Oids(1192, 7654, 7727));
				LoadFirstValid(KeyAt(1204), Oids(1208, 7800, 7873));
				LoadFirstValid(KeyAt(1220), Oids(1224, 7946, 8019));

				// These four keys each take a list of seven OIDs and use LoadFirstPositive rather
				// than LoadFirstValid.
				LoadFirstPositive(KeyAt(1236), Oids(1240, 8092, 8165, 8240, 8313, 8388, 8463, 8538));
				LoadFirstPositive(KeyAt(1272), Oids(1276, 8613, 8686, 8761, 8834, 8909, 8984, 9059));
				LoadFirstPositive(KeyAt(1308), Oids(1312, 9134, 9207, 9282, 9355, 9430, 9505, 9580));
				LoadFirstPositive(KeyAt(1344), Oids(1348, 9655, 9728, 9803, 9876, 9951, 10026, 10101));
			}

			// The seven extra keys below load only when GroupName contains this table string.
			if (!GroupName.Contains(StringTable.Get(10176)))
				return;

			LoadFirstValid(KeyAt(1380), Oids(1384, 10191));
			LoadFirstValid(KeyAt(1392), Oids(1396, 10260));
			LoadFirstValid(KeyAt(1404), Oids(1408, 10329));
			LoadFirstValid(KeyAt(1416), Oids(1420, 10398));
			LoadFirstValid(KeyAt(1428), Oids(1432, 10469));
			LoadFirstValid(KeyAt(1440), Oids(1444, 10538));
			LoadFirstValid(KeyAt(1452), Oids(1456, 10607));
		}
	}
}

/*
 * Reads one SNMP value under a base OID, turns its bytes into text, splits that text into a token
 * list with a regular expression, and walks the list with cursors that ComputePageRange moves
 * forward. Each recognised upper-cased token picks a category, suffix, kind and up to three
 * numbers, taken from ParseScaledBits or ReadStatusBits. Each accepted token becomes a
 * PrinterAuditData in a dictionary keyed by the token. After the walk, tokens that have a
 * preferred alternative are pruned. The survivors are then stored as an array in one sub-group of
 * auditData, or that sub-group is removed when the count is not above a threshold.
 */
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace PrinterAudit
{
	public sealed partial class PrinterAuditCollector2 : IDeviceProbe
	{
		/// <summary>
		/// Returns nothing and writes its result into auditData.SubGroups. The fields array decides
		/// which attributes every new entry can hold, and each write below is checked with
		/// HasAttribute. Exceptions inside the read and the walk are caught and logged rather than
		/// passed on.
		/// </summary>
		private void CollectSubGroups(IOnsiteSnmp snmp, string baseOid, PrinterAuditData auditData, AuditField[] fields)
		{
			// Declared outside the try, so entries collected before a failure still go through the
			// pruning and storing steps after the catch.
			Dictionary<string, PrinterAuditData> dictionary = new Dictionary<string, PrinterAuditData>();
			try
			{
				// The OID is baseOid followed by a decoded suffix. When baseOid is empty, the
				// request uses that suffix alone.
				AuditExport.ScanValue snmpValue = snmp.GetEx(baseOid + EncodedStrings.DecodeString(17461));
				List<string> list = new List<string>();
				string text = "";
				// A null result or null ValueByte leaves text as "". The regex then finds no match
				// and list stays empty.
				if (snmpValue != null)
				{
					if (snmpValue.ValueByte != null)
					{
						// The branch depends on whether baseOid is empty, not on the content of
						// the value. A non-empty baseOid decodes the bytes as text with the
						// class's responseEncoding. An empty one formats them as hex.
						if (!string.IsNullOrEmpty(baseOid))
						{
							text = responseEncoding.GetString(snmpValue.ValueByte);
							// String.Split treats every char in this array as a separator. Only
							// the one slot chosen by the embedded index is assigned here.
							char[] separators = new char[EmbeddedData.ReadInt32(6139)];
							separators[EmbeddedData.ReadInt32(6143)] = (char)EmbeddedData.ReadInt32(6147);
							string[] parts = text.Split(separators);
							text = "";
							// The start index and step both come from embedded data. Only parts
							// whose length equals a fixed value are kept, each followed by the
							// same decoded joiner used in the hex branch. Trim then strips the
							// outer whitespace.
							for (int index = EmbeddedData.ReadInt32(6151); index < parts.Length; index += EmbeddedData.ReadInt32(6159))
							{
								string part = parts[index];
								if (part.Length == EmbeddedData.ReadInt32(6155))
								{
									text = text + part + EncodedStrings.DecodeString(4503);
								}
							}
							text = text.Trim();
						}
						else
						{
							byte[] valueByte = snmpValue.ValueByte;
							// BitConverter.ToString writes each byte as two upper-case hex digits
							// joined by '-', for example {0x1A, 0x2B} gives "1A-2B". The Replace
							// then changes a decoded string into the same joiner as the other
							// branch.
							text = BitConverter.ToString(valueByte);
							text = text.Replace(EncodedStrings.DecodeString(6), EncodedStrings.DecodeString(4503));
						}
					}
				}
				// Every match becomes one token in list, in the order it appears in text.
				Regex regex = new Regex(EncodedStrings.DecodeString(5593));
				Match match = regex.Match(text);
				if (match.Success)
				{
					list.Add(match.Value);
					// NextMatch is called twice per step, once to test and once to advance. Both
					// calls start from the end of the same current match, so they return the same
					// next match and no token is skipped.
					while (match.NextMatch().Success)
					{
						match = match.NextMatch();
						list.Add(match.Value);
					}
				}
				// Compares the token at a fixed offset from the end, upper-cased, with a decoded
				// string, and removes a token at a fixed offset from the end when they are equal.
				// If list is too short for that offset, the index is out of range. The outer catch
				// then logs it and nothing is collected.
				if (list[list.Count - EmbeddedData.ReadInt32(6163)].ToUpper().Equals(EncodedStrings.DecodeString(5632)))
				{
					list.RemoveAt(list.Count - EmbeddedData.ReadInt32(6167));
				}
				// These three cursors start at fixed values, and ComputePageRange adjusts them by
				// ref before the first token is read. Because list is also passed by ref, that
				// call may replace the list itself.
				int nameIndex = EmbeddedData.ReadInt32(6171);
				int valueIndex = EmbeddedData.ReadInt32(6175);
				int endIndex = EmbeddedData.ReadInt32(6179);
				ComputePageRange(ref list, ref nameIndex, ref valueIndex, ref endIndex);
				int entryIndex = EmbeddedData.ReadInt32(6183);
				// Both nameIndex and endIndex must lie inside list. Either one reaching list.Count
				// ends the walk.
				while (nameIndex < list.Count && endIndex < list.Count)
				{
					// ToUpper uses the current culture, and each comparison below is an ordinal ==
					// against a decoded key.
					string token = list[nameIndex].ToUpper();
					// These defaults stay in place for a token that matches none of the branches.
					// Whether such a token is stored then depends only on the default include
					// flag.
					bool include = EmbeddedData.ReadInt32(6187) != 0;
					string category = "";
					string suffix = "";
					int kind = EmbeddedData.ReadInt32(6191);
					int primary = EmbeddedData.ReadInt32(6195);
					int secondary = EmbeddedData.ReadInt32(6199);
					int tertiary = EmbeddedData.ReadInt32(6203);
					int raw;
					// Each branch follows one of two patterns. In one, ParseScaledBits returns a
					// single value, used as primary or rescaled into it. In the other,
					// ReadStatusBits fills primary, secondary and tertiary through ref and returns
					// a raw value.
					if (token == EncodedStrings.DecodeString(17534))
					{
						category = EncodedStrings.DecodeString(17674);
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						suffix = EncodedStrings.DecodeString(17695);
						kind = EmbeddedData.ReadInt32(6219);
						include = EmbeddedData.ReadInt32(6223) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17539))
					{
						// raw is not used by this branch after the call. Only the branch that
						// tests it further down reads it again.
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						category = EncodedStrings.DecodeString(17706);
						kind = EmbeddedData.ReadInt32(6291);
						suffix = EncodedStrings.DecodeString(17695);
						include = EmbeddedData.ReadInt32(6295) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17544))
					{
						raw = ParseScaledBits(list, nameIndex, valueIndex);
						// The rescale multiplies before it divides, in int arithmetic, so the
						// result is truncated toward zero. For example, factors 3 and 4 turn raw
						// 10 into 30 / 4 = 7.
						primary = raw * EmbeddedData.ReadInt32(6299) / EmbeddedData.ReadInt32(6303);
						category = EncodedStrings.DecodeString(17729);
						kind = EmbeddedData.ReadInt32(6307);
						suffix = EncodedStrings.DecodeString(17695);
						include = EmbeddedData.ReadInt32(6311) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17549))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(17795);
						suffix = EncodedStrings.DecodeString(17822);
						kind = EmbeddedData.ReadInt32(6347);
						include = EmbeddedData.ReadInt32(6351) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17554))
					{
						category = EncodedStrings.DecodeString(17674);
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						suffix = EncodedStrings.DecodeString(17695);
						kind = EmbeddedData.ReadInt32(6227);
						include = EmbeddedData.ReadInt32(6231) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17559))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(17748);
						suffix = EncodedStrings.DecodeString(17769);
						kind = EmbeddedData.ReadInt32(6315);
						include = EmbeddedData.ReadInt32(6319) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17564))
					{
						category = EncodedStrings.DecodeString(17674);
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						suffix = EncodedStrings.DecodeString(17695);
						kind = EmbeddedData.ReadInt32(6235);
						include = EmbeddedData.ReadInt32(6239) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17569))
					{
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						category = EncodedStrings.DecodeString(17795);
						kind = EmbeddedData.ReadInt32(6355);
						suffix = EncodedStrings.DecodeString(17822);
						include = EmbeddedData.ReadInt32(6359) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17574))
					{
						raw = ParseScaledBits(list, nameIndex, valueIndex);
						primary = raw * EmbeddedData.ReadInt32(6363) / EmbeddedData.ReadInt32(6367);
						category = EncodedStrings.DecodeString(17837);
						kind = EmbeddedData.ReadInt32(6371);
						suffix = EncodedStrings.DecodeString(17822);
						include = EmbeddedData.ReadInt32(6375) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17579))
					{
						category = EncodedStrings.DecodeString(17674);
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						suffix = EncodedStrings.DecodeString(17695);
						kind = EmbeddedData.ReadInt32(6243);
						include = EmbeddedData.ReadInt32(6247) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17584))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(17706);
						suffix = EncodedStrings.DecodeString(17695);
						kind = EmbeddedData.ReadInt32(6283);
						include = EmbeddedData.ReadInt32(6287) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17589))
					{
						category = EncodedStrings.DecodeString(17427);
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						// When the raw status equals either of two fixed values, fixed values
						// replace the secondary and primary that ReadStatusBits set.
						if (raw == EmbeddedData.ReadInt32(6251) || raw == EmbeddedData.ReadInt32(6255))
						{
							secondary = EmbeddedData.ReadInt32(6259);
							primary = EmbeddedData.ReadInt32(6263);
						}
						kind = EmbeddedData.ReadInt32(6267);
						include = EmbeddedData.ReadInt32(6271) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17594))
					{
						// This branch sets no suffix, so suffix stays "" and the suffix attribute
						// is not written for this token.
						category = EncodedStrings.DecodeString(17427);
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						kind = EmbeddedData.ReadInt32(6275);
						include = EmbeddedData.ReadInt32(6279) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17599))
					{
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						category = EncodedStrings.DecodeString(17748);
						kind = EmbeddedData.ReadInt32(6323);
						suffix = EncodedStrings.DecodeString(17769);
						include = EmbeddedData.ReadInt32(6327) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17604))
					{
						raw = ParseScaledBits(list, nameIndex, valueIndex);
						primary = raw * EmbeddedData.ReadInt32(6331) / EmbeddedData.ReadInt32(6335);
						category = EncodedStrings.DecodeString(17778);
						kind = EmbeddedData.ReadInt32(6339);
						suffix = EncodedStrings.DecodeString(17769);
						include = EmbeddedData.ReadInt32(6343) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17609))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(17860);
						suffix = EncodedStrings.DecodeString(17885);
						kind = EmbeddedData.ReadInt32(6379);
						include = EmbeddedData.ReadInt32(6383) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17614))
					{
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						category = EncodedStrings.DecodeString(17860);
						kind = EmbeddedData.ReadInt32(6387);
						suffix = EncodedStrings.DecodeString(17885);
						include = EmbeddedData.ReadInt32(6391) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17619))
					{
						raw = ParseScaledBits(list, nameIndex, valueIndex);
						primary = raw * EmbeddedData.ReadInt32(6395) / EmbeddedData.ReadInt32(6399);
						category = EncodedStrings.DecodeString(17898);
						kind = EmbeddedData.ReadInt32(6403);
						suffix = EncodedStrings.DecodeString(17885);
						include = EmbeddedData.ReadInt32(6407) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17624))
					{
						category = EncodedStrings.DecodeString(17919);
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						suffix = EncodedStrings.DecodeString(17769);
						kind = EmbeddedData.ReadInt32(6411);
						include = EmbeddedData.ReadInt32(6415) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17629))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(17099);
						kind = EmbeddedData.ReadInt32(6459);
						include = EmbeddedData.ReadInt32(6463) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17634))
					{
						category = EncodedStrings.DecodeString(17919);
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						suffix = EncodedStrings.DecodeString(17769);
						kind = EmbeddedData.ReadInt32(6419);
						include = EmbeddedData.ReadInt32(6423) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17639))
					{
						category = EncodedStrings.DecodeString(17938);
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						suffix = EncodedStrings.DecodeString(17822);
						kind = EmbeddedData.ReadInt32(6427);
						include = EmbeddedData.ReadInt32(6431) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17644))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(17986);
						kind = EmbeddedData.ReadInt32(6475);
						include = EmbeddedData.ReadInt32(6479) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17649))
					{
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						category = EncodedStrings.DecodeString(17938);
						suffix = EncodedStrings.DecodeString(17822);
						kind = EmbeddedData.ReadInt32(6435);
						include = EmbeddedData.ReadInt32(6439) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17654))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(17963);
						suffix = EncodedStrings.DecodeString(17885);
						kind = EmbeddedData.ReadInt32(6443);
						include = EmbeddedData.ReadInt32(6447) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17659))
					{
						primary = ParseScaledBits(list, nameIndex, valueIndex);
						category = EncodedStrings.DecodeString(18007);
						kind = EmbeddedData.ReadInt32(6483);
						include = EmbeddedData.ReadInt32(6487) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17664))
					{
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						category = EncodedStrings.DecodeString(17963);
						suffix = EncodedStrings.DecodeString(17885);
						kind = EmbeddedData.ReadInt32(6451);
						include = EmbeddedData.ReadInt32(6455) != 0;
					}
					else if (token == EncodedStrings.DecodeString(17669))
					{
						raw = ReadStatusBits(list, nameIndex, valueIndex, ref primary, ref secondary, ref tertiary);
						category = EncodedStrings.DecodeString(17099);
						kind = EmbeddedData.ReadInt32(6467);
						include = EmbeddedData.ReadInt32(6471) != 0;
					}
					// A value is written only if fields contains its attribute, and only if it is
					// non-empty or differs from a sentinel. primary must also stay at or below an
					// upper bound. Values that fail these checks are left unset rather than stored
					// as defaults.
					if (include)
					{
						PrinterAuditData entry = new PrinterAuditData(fields);
						if (entry.HasAttribute((AuditField)EmbeddedData.ReadInt32(6491)))
						{
							if (!string.IsNullOrEmpty(category))
							{
								entry[(AuditField)EmbeddedData.ReadInt32(6495)] = category;
							}
						}
						if (entry.HasAttribute((AuditField)EmbeddedData.ReadInt32(6499)) && kind != EmbeddedData.ReadInt32(6503))
						{
							entry[(AuditField)EmbeddedData.ReadInt32(6507)] = kind;
						}
						if (entry.HasAttribute((AuditField)EmbeddedData.ReadInt32(6511)))
						{
							if (!string.IsNullOrEmpty(suffix))
							{
								entry[(AuditField)EmbeddedData.ReadInt32(6515)] = suffix;
							}
						}
						if (entry.HasAttribute((AuditField)EmbeddedData.ReadInt32(6519)) && secondary != EmbeddedData.ReadInt32(6523))
						{
							entry[(AuditField)EmbeddedData.ReadInt32(6527)] = secondary;
						}
						if (entry.HasAttribute((AuditField)EmbeddedData.ReadInt32(6531)) && primary != EmbeddedData.ReadInt32(6535) && primary <= EmbeddedData.ReadInt32(6539))
						{
							entry[(AuditField)EmbeddedData.ReadInt32(6543)] = primary;
						}
						if (entry.HasAttribute((AuditField)EmbeddedData.ReadInt32(6547)) && tertiary != EmbeddedData.ReadInt32(6551))
						{
							entry[(AuditField)EmbeddedData.ReadInt32(6555)] = tertiary;
						}
						// entry receives the number from before the increment, so the first
						// included token gets the seed value. This sequence counts every included
						// token, including ones later overwritten or pruned, so gaps can appear in
						// it.
						int currentIndex = entryIndex;
						entryIndex = currentIndex + EmbeddedData.ReadInt32(6563);
						entry[(AuditField)EmbeddedData.ReadInt32(6559)] = currentIndex;
						// The indexer assignment overwrites an earlier entry with the same token,
						// so only the last occurrence of a repeated token is kept.
						dictionary[token] = entry;
					}
					try
					{
						// Moves the cursors to the next token. Any exception here ends the walk
						// without logging, and the entries collected so far are kept.
						ComputePageRange(ref list, ref nameIndex, ref valueIndex, ref endIndex);
					}
					catch
					{
						break;
					}
				}
			}
			catch (Exception ex)
			{
				// Logs only the stack trace, formatted into a decoded message, and execution then
				// continues to the pruning step with whatever the dictionary holds.
				logger.Log((LogLevel)EmbeddedData.ReadInt32(6567), string.Format(EncodedStrings.DecodeString(18028), ex.StackTrace));
			}
			// Only a dictionary holding more entries than the threshold is stored. Otherwise
			// control falls through to the removal at the end.
			if (dictionary.Count > EmbeddedData.ReadInt32(6571))
			{
				// Each if/else-if chain sets a preference order among three tokens. When the first
				// is present, both others are dropped. When only the second is present, the third
				// is dropped. For example, with 17539 and 17544 present but not 17584, only 17544
				// is removed. Removing a key that is absent does nothing.
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17584)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17539));
					dictionary.Remove(EncodedStrings.DecodeString(17544));
				}
				else if (dictionary.ContainsKey(EncodedStrings.DecodeString(17539)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17544));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17559)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17599));
					dictionary.Remove(EncodedStrings.DecodeString(17604));
				}
				else if (dictionary.ContainsKey(EncodedStrings.DecodeString(17599)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17604));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17549)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17569));
					dictionary.Remove(EncodedStrings.DecodeString(17574));
				}
				else if (dictionary.ContainsKey(EncodedStrings.DecodeString(17569)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17574));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17609)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17614));
					dictionary.Remove(EncodedStrings.DecodeString(17619));
				}
				else if (dictionary.ContainsKey(EncodedStrings.DecodeString(17614)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17619));
				}
				// These single checks drop one alternative token whenever its preferred token is
				// present. They have no second level.
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17589)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17594));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17534)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17554));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17624)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17634));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17639)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17649));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17654)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17664));
				}
				if (dictionary.ContainsKey(EncodedStrings.DecodeString(17629)))
				{
					dictionary.Remove(EncodedStrings.DecodeString(17669));
				}
				// The array is sized to the entries that survive pruning. CopyTo fills it in the
				// order Dictionary.Values enumerates, and Dictionary does not specify that order.
				auditData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(6575)] = new PrinterAuditData[dictionary.Count];
				dictionary.Values.CopyTo(auditData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(6579)], EmbeddedData.ReadInt32(6583));
				int i = EmbeddedData.ReadInt32(6587);
				// Writes each entry's array position into one of its attributes, so that attribute
				// matches the final order after pruning. The group key is read again from embedded
				// data on each pass.
				while (i < auditData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(6603)].Length)
				{
					auditData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(6591)][i][(AuditField)EmbeddedData.ReadInt32(6595)] = i;
					i += EmbeddedData.ReadInt32(6599);
				}
				// Returns early so that the successful path does not reach the removal below.
				return;
			}
			// Removes this sub-group from auditData, so a device with too few surviving entries
			// leaves no stale array from an earlier run.
			auditData.SubGroups.Remove((AuditGroup)EmbeddedData.ReadInt32(6607));
		}
	}
}

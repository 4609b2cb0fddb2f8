/*
 * Reads printer counters and status values over SNMP, and classifies the consumable supply entries
 * held in PrinterAuditData records. The SNMP helpers send GET or GETNEXT requests under a
 * caller-supplied OID prefix. The walking helpers keep following successors only while the
 * returned identifier still contains the queried OID. The consumable helpers scan an item
 * sub-group and parse a type field into ConsumableTypes. They look for ISO10180ColorantValues
 * names in text fields, then use the matches to mark items, fill in missing colorant names or pick
 * a status code. Several SNMP paths catch exceptions, so a failing device query leaves fields
 * unset instead of aborting the audit.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;

namespace PrinterAudit
{
	public sealed partial class PrinterAuditCollector2 : IDeviceProbe
	{
		/// <summary>
		/// Stores a parsed counter only when the array has the expected length, a referenced field
		/// is populated and a status field holds one expected value. Any exception, including an
		/// invalid cast of the status field, is logged with its stack trace and swallowed.
		/// </summary>
		private void CollectCounter(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData[] items)
		{
			try
			{
				// The null check runs before the unboxing cast below, so a missing status does not
				// throw a NullReferenceException there.
				if (items.Length != EmbeddedData.ReadInt32(7919) || null == items[EmbeddedData.ReadInt32(7923)][(AuditField)EmbeddedData.ReadInt32(7927)])
				{
					return;
				}

				var status = (int)items[EmbeddedData.ReadInt32(7931)][(AuditField)EmbeddedData.ReadInt32(7935)];
				if (status != EmbeddedData.ReadInt32(7939))
				{
					return;
				}

				var counter = ParseCounterValue(snmp, oidPrefix);
				// The threshold decides whether the parsed value is written; otherwise the target
				// field keeps its previous content.
				if (counter >= EmbeddedData.ReadInt32(7943))
				{
					items[EmbeddedData.ReadInt32(7947)][(AuditField)EmbeddedData.ReadInt32(7951)] = counter;
				}
			}
			catch (Exception ex)
			{
				logger.Log((LogLevel)EmbeddedData.ReadInt32(7955), string.Format(EncodedStrings.DecodeString(23803), ex.StackTrace), Array.Empty<object>());
			}
		}

		/// <summary>
		/// Sends a single GET for prefix plus suffix and decodes the reply with responseEncoding.
		/// It then matches the text against a regex and parses a named group as an int. A null
		/// result, a failed match or a non-numeric group all fall through to the fallback return.
		/// </summary>
		private int ParseCounterValue(IOnsiteSnmp snmp, string oidPrefix)
		{
			var result = snmp.GetEx(oidPrefix + EncodedStrings.DecodeString(23894));
			if (result != null)
			{
				if (result.Value != null)
				{
					var regex = new Regex(EncodedStrings.DecodeString(23965));
					var text = PrinterAuditHelpers.DecodeRegexBytes(result.Value.ToString(), responseEncoding);
					var match = regex.Match(text);

					if (match.Success)
					{
						// Indexing Groups by an unknown name yields an unsuccessful group whose
						// Value is empty, so TryParse fails and the fallback is returned.
						var groupValue = match.Groups[EncodedStrings.DecodeString(24028)].Value;
						if (int.TryParse(groupValue, out var number))
						{
							return number;
						}
					}
				}
			}

			return EmbeddedData.ReadInt32(7959);
		}

		/// <summary>
		/// Gives one result when any item in the sub-group passes HasRestrictedFields and another
		/// when none does. Separate results are returned for a missing sub-group or null data.
		/// </summary>
		private static bool HasMatchingSubGroup(PrinterAuditData data)
		{
			if (data != null)
			{
				// The TryGetValue return is ignored; a missing key leaves subGroup null, which the
				// next check handles.
				data.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(7963), out var subGroup);
				if (subGroup != null)
				{
					var found = EmbeddedData.ReadInt32(7967) != 0;
					for (var index = EmbeddedData.ReadInt32(7971); index < subGroup.Length; index += EmbeddedData.ReadInt32(7979))
					{
						var item = subGroup[index];
						if (PrinterAuditHelpers.HasRestrictedFields(item))
						{
							found = EmbeddedData.ReadInt32(7975) != 0;
							break;
						}
					}

					return found;
				}

				return EmbeddedData.ReadInt32(7983) != 0;
			}

			return EmbeddedData.ReadInt32(7987) != 0;
		}

		/// <summary>
		/// No null check on data. Exceptions from Enum.Parse inside IsConsumableType are not caught
		/// here and reach the caller.
		/// </summary>
		private static void MarkConsumableItems(PrinterAuditData data)
		{
			if (data.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(7991), out var subGroup))
			{
				for (var index = EmbeddedData.ReadInt32(7995); index < subGroup.Length; index += EmbeddedData.ReadInt32(8007))
				{
					var item = subGroup[index];
					if (null != item[(AuditField)EmbeddedData.ReadInt32(7999)])
					{
						if (IsConsumableType(item))
						{
							item[(AuditField)EmbeddedData.ReadInt32(8003)] = EncodedStrings.DecodeString(16727);
						}
					}
				}
			}
		}

		/// <summary>
		/// Scans consumable items, stopping at the first one that HasAnyColorant accepts, and
		/// records whether a consumable and an IsColorantItem match were seen. The flags pick one
		/// of two codes. A missing sub-group, no consumable, or an exception from parsing returns
		/// the final default.
		/// </summary>
		private static int ResolveStatusCode(PrinterAuditData data)
		{
			if (data.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(8011), out var subGroup))
			{
				try
				{
					bool anyColorant = EmbeddedData.ReadInt32(8015) != 0,
						colorantItem = EmbeddedData.ReadInt32(8019) != 0,
						hasConsumable = EmbeddedData.ReadInt32(8023) != 0;

					for (var index = EmbeddedData.ReadInt32(8027); index < subGroup.Length; index += EmbeddedData.ReadInt32(8047))
					{
						var item = subGroup[index];
						if (null != item[(AuditField)EmbeddedData.ReadInt32(8031)])
						{
							if (IsConsumableType(item))
							{
								hasConsumable = EmbeddedData.ReadInt32(8035) != 0;
								if (HasAnyColorant(item))
								{
									anyColorant = EmbeddedData.ReadInt32(8039) != 0;
									// Stopping here leaves later items unexamined, so colorantItem
									// reflects only the items scanned before this one.
									break;
								}

								if (IsColorantItem(item))
								{
									colorantItem = EmbeddedData.ReadInt32(8043) != 0;
								}
							}
						}
					}

					if (hasConsumable)
					{
						if (colorantItem && !anyColorant)
						{
							return EmbeddedData.ReadInt32(8051);
						}

						if (anyColorant)
						{
							return EmbeddedData.ReadInt32(8055);
						}
					}
				}
				catch
				{
				}
			}

			return EmbeddedData.ReadInt32(8059);
		}

		/// <summary>
		/// Enum.Parse accepts member names or numeric strings, with case sensitivity set by its
		/// third argument. Unknown names throw ArgumentException, and a null field throws
		/// NullReferenceException. The parsed value is then compared against a fixed set of seven
		/// members.
		/// </summary>
		private static bool IsConsumableType(PrinterAuditData item)
		{
			var type = (ConsumableTypes)Enum.Parse(typeof(ConsumableTypes), item[(AuditField)EmbeddedData.ReadInt32(8063)].ToString(), EmbeddedData.ReadInt32(8067) != 0);
			var typeValue = (int)type;
			if (typeValue == EmbeddedData.ReadInt32(8071) || typeValue == EmbeddedData.ReadInt32(8075) || typeValue == EmbeddedData.ReadInt32(8079) || typeValue == EmbeddedData.ReadInt32(8083) || typeValue == EmbeddedData.ReadInt32(8087) || typeValue == EmbeddedData.ReadInt32(8091) || typeValue == EmbeddedData.ReadInt32(8095))
			{
				return EmbeddedData.ReadInt32(8099) != 0;
			}

			return EmbeddedData.ReadInt32(8103) != 0;
		}

		/// <summary>
		/// Tests a single colorant member name against the item's text fields.
		/// </summary>
		private static bool IsColorantItem(PrinterAuditData item)
		{
			if (FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8107)).ToString()))
			{
				return EmbeddedData.ReadInt32(8111) != 0;
			}

			return EmbeddedData.ReadInt32(8115) != 0;
		}

		/// <summary>
		/// Accepts the item if any of seven colorant member names, or one extra string, appears in
		/// its text fields.
		/// </summary>
		private static bool HasAnyColorant(PrinterAuditData item)
		{
			if (FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8119)).ToString()) || FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8123)).ToString()) || FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8127)).ToString()) || FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8131)).ToString()) || FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8135)).ToString()) || FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8139)).ToString()) || FieldContainsText(item, ((ISO10180ColorantValues)EmbeddedData.ReadInt32(8143)).ToString()) || FieldContainsText(item, EncodedStrings.DecodeString(24039)))
			{
				return EmbeddedData.ReadInt32(8147) != 0;
			}

			return EmbeddedData.ReadInt32(8151) != 0;
		}

		/// <summary>
		/// Because &amp;&amp; binds tighter than ||, each null check guards its own Contains call.
		/// The field text is trimmed and lowercased with the current culture before the substring
		/// test, so only lowercase search text can match.
		/// </summary>
		private static bool FieldContainsText(PrinterAuditData item, string text)
		{
			if (null != item[(AuditField)EmbeddedData.ReadInt32(8155)] && item[(AuditField)EmbeddedData.ReadInt32(8159)].ToString().Trim().ToLower().Contains(text) || null != item[(AuditField)EmbeddedData.ReadInt32(8163)] && item[(AuditField)EmbeddedData.ReadInt32(8167)].ToString().Trim().ToLower().Contains(text))
			{
				return EmbeddedData.ReadInt32(8171) != 0;
			}

			return EmbeddedData.ReadInt32(8175) != 0;
		}

		/// <summary>
		/// Applies ResolveColorantName to every consumable-typed entry of a flat array. Enum.Parse
		/// exceptions propagate.
		/// </summary>
		private static void ResolveConsumableNames(PrinterAuditData[] items)
		{
			for (var index = EmbeddedData.ReadInt32(8179); index < items.Length; index += EmbeddedData.ReadInt32(8187))
			{
				var item = items[index];
				if (null != item[(AuditField)EmbeddedData.ReadInt32(8183)])
				{
					if (IsConsumableType(item))
					{
						ResolveColorantName(item);
					}
				}
			}
		}

		/// <summary>
		/// Runs only when the target field is empty and the source field is present, so an existing
		/// name is never overwritten. Enum.GetNames returns names ordered by underlying value, so
		/// when the text holds two names, the lower-valued one wins. The name is stored as a
		/// string, not as an enum value.
		/// </summary>
		private static void ResolveColorantName(PrinterAuditData item)
		{
			if (null == item[(AuditField)EmbeddedData.ReadInt32(8191)] && null != item[(AuditField)EmbeddedData.ReadInt32(8195)])
			{
				var colorantNames = Enum.GetNames(typeof(ISO10180ColorantValues));
				for (var index = EmbeddedData.ReadInt32(8199); index < colorantNames.Length; index += EmbeddedData.ReadInt32(8211))
				{
					var colorantName = colorantNames[index];
					if (item[(AuditField)EmbeddedData.ReadInt32(8203)].ToString().Trim().ToLower().Contains(colorantName.ToString()))
					{
						item[(AuditField)EmbeddedData.ReadInt32(8207)] = colorantName;
						break;
					}
				}
			}
		}

		/// <summary>
		/// Issues one GETNEXT per suffix. A reply is accepted only when its value is non-empty, its
		/// OID still contains the suffix and its value parses as an int. Equality and greater-than
		/// tests then map the reply to a code. Cancellation returns its own code, and exceptions
		/// fall to the default.
		/// </summary>
		private static int QueryStatusCode(IOnsiteSnmp snmp, string oidPrefix, CancellationToken cancellationToken)
		{
			try
			{
				var oidSuffixes = new List<string>();
				oidSuffixes.Add(EncodedStrings.DecodeString(24058));
				foreach (var oidSuffix in oidSuffixes)
				{
					if (cancellationToken.IsCancellationRequested)
						return EmbeddedData.ReadInt32(8215);
					var result = snmp.GetNextEx(oidPrefix + oidSuffix);
					if (result != null && result.Value != null)
					{
						if (!string.IsNullOrEmpty(result.Value.ToString()))
						{
							// GETNEXT may answer with an OID beyond the requested subtree; this
							// substring test rejects such replies.
							if (result.ObjectIdentifier.Contains(oidSuffix))
							{
								if (int.TryParse(result.Value.ToString(), out var code))
								{
									if (code == EmbeddedData.ReadInt32(8219))
									{
										return EmbeddedData.ReadInt32(8223);
									}

									if (code > EmbeddedData.ReadInt32(8227))
									{
										return EmbeddedData.ReadInt32(8231);
									}
								}
							}
						}
					}
				}
			}
			catch
			{
			}

			return EmbeddedData.ReadInt32(8235);
		}

		/// <summary>
		/// Walks successors of searchOid until a value equals either of two strings, the reply
		/// leaves the subtree, the reply is null, or a request throws. The field is written only
		/// when found is set; cancellation returns without writing.
		/// </summary>
		private static void ReadSubtreeValue(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData data, CancellationToken cancellationToken)
		{
			var searchOid = EncodedStrings.DecodeString(24105); //search value
			var currentOid = searchOid;

			bool value = EmbeddedData.ReadInt32(8239) != 0, found = EmbeddedData.ReadInt32(8243) != 0;
			while (true)
			{
				if (cancellationToken.IsCancellationRequested)
					return;
				try
				{
					var result = snmp.GetNextEx(oidPrefix + currentOid);
					if (result != null)
					{
						if (result.Value != null)
						{
							//if output contains query, continue to get value
							if (result.ObjectIdentifier.ToString().Contains(searchOid))
							{
								found = EmbeddedData.ReadInt32(8247) != 0;
								var text = result.Value.ToString();
								if (text.Equals(EncodedStrings.DecodeString(24156)) || text.Equals(EncodedStrings.DecodeString(24159)))
								{
									value = EmbeddedData.ReadInt32(8251) != 0;
									break;
								}

								//continue to next object identifier
								currentOid = result.ObjectIdentifier.ToString();
								continue;
							}
						}
					}
					// A null reply, a null value or an OID outside the subtree ends the walk.
					break;
				}
				catch (Exception)
				{
					found = EmbeddedData.ReadInt32(8255) != 0;
					break;
				}
			}

			if (found)
			{
				data[(AuditField)EmbeddedData.ReadInt32(8259)] = value;
			}
		}

		/// <summary>
		/// Looks up the OID list for the field via IndexOfAuditField and splits it into alternative
		/// base OIDs. It walks each base in turn and joins the values found for the first base that
		/// yields enough of them. Cancellation returns immediately and discards whatever was
		/// collected.
		/// </summary>
		private static void ReadJoinedWalkValues(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData data, string[] oidTable, AuditField field, CancellationToken cancellationToken)
		{
			var fieldIndex = PrinterAuditHelpers.IndexOfAuditField(field);
			var oidList = oidTable[fieldIndex];

			if (oidList != null)
			{
				var baseOids = Regex.Split(oidList, EncodedStrings.DecodeString(3096));
				for (var index = EmbeddedData.ReadInt32(8263); index < baseOids.Length; index += EmbeddedData.ReadInt32(8271))
				{
					var baseOid = baseOids[index];
					var values = new List<string>();
					try
					{
						var currentOid = baseOid;
						while (true)
						{
							if (cancellationToken.IsCancellationRequested)
								return;
							try
							{
								var result = snmp.GetNextEx(oidPrefix + currentOid);
								if (result != null)
								{
									if (result.Value != null)
									{
										// The Contains test keeps the walk inside the current base
										// subtree.
										if (result.ObjectIdentifier.ToString().Contains(baseOid))
										{
											values.Add(result.Value.ToString());

											currentOid = result.ObjectIdentifier.ToString();
											continue;
										}
									}
								}
								break;
							}
							catch (Exception)
							{
								// A failing request ends this walk but keeps the values already
								// collected.
								break;
							}
						}
					}
					catch
					{
					}

					if (values != null)
					{
						if (values.Count > EmbeddedData.ReadInt32(8267))
						{
							data[field] = string.Join(EncodedStrings.DecodeString(1), values.ToArray());
							// The first base OID that yields values wins; later alternatives are
							// not queried.
							break;
						}
					}
				}
			}
		}

		/// <summary>
		/// Advances a cursor through a flat list of fields. Index moves a fixed step past offset.
		/// When that index is within the list, length is parsed from a nearby element and offset
		/// moves past index plus the length. When it is out of range, length and offset stay
		/// unchanged, so callers can stop on index &gt;= fields.Count.
		/// </summary>
		public static void ComputePageRange(ref List<string> fields, ref int index, ref int length, ref int offset)
		{
			index = offset + EmbeddedData.ReadInt32(8275);

			if (index < fields.Count)
			{
				// Convert.ToInt32 with a base argument accepts only bases 2, 8, 10 or 16. It
				// throws FormatException on text that is not a number in that base.
				length = Convert.ToInt32(fields[index + EmbeddedData.ReadInt32(8279)], EmbeddedData.ReadInt32(8283));
				offset = index + EmbeddedData.ReadInt32(8287) + length;
			}
		}
	}
}

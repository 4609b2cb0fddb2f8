/*
 * Fills a printer's audit record from SNMP reads, working on the per-group row arrays kept in
 * auditData.SubGroups and on the record's own fields. A table walk lines up each column's values
 * with rows by walk order, adds rows as needed, drops rows by a max-capacity value and then keeps
 * or removes the group. Further steps read consumable IDs for toner and OPC rows, choose a model
 * name from candidate OIDs, and copy and possibly reverse response bytes by brand and model
 * patterns. Reads that fail are retried with longer timeouts, and the original timeout is put back
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using AuditExport;
using IXMEBEX.Fallback.Onsite.Common.Models;

namespace PrinterAudit
{
    public sealed partial class PrinterAuditCollector2 : IDeviceProbe
    {
        /// <summary>
        /// For each field whose OID is non-empty, walks the subtree under that OID with GetNextEx
        /// and writes the nth value returned into the nth row. fields and oids are parallel arrays
        /// indexed by i. If the group is absent or cancellation is seen, SubGroups is left
        /// unchanged.
        /// </summary>
        private static void FillAuditFieldsFromWalk(DateTime? bootTime, AuditGroup group, AuditField[] fields, string[] oids, IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData auditData, CancellationToken cancellationToken)
        {
            // quick exit
            if (!auditData.SubGroups.TryGetValue(group, out var array))
            {
                return;
            }

            // Rows are edited and appended on this copy, and SubGroups is only overwritten at the
            // end, so a cancelled walk discards every change.
            var list = new List<PrinterAuditData>(array);
            // Decides at the end whether the group is kept or removed; it is set again each time a
            // value is stored.
            var flag = EmbeddedData.ReadInt32(6907) != 0;
            for (var i = EmbeddedData.ReadInt32(6911); i < fields.Length; i += EmbeddedData.ReadInt32(6975))
            {
                // Fields that the chosen existing row does not declare are skipped entirely.
                var flag2 = auditData.SubGroups[group][EmbeddedData.ReadInt32(6915)].HasField(fields[i]);
                // Acts as an if: the break after the inner loop means the body runs at most once
                // per field.
                while (flag2 && !string.IsNullOrEmpty(oids[i]))
                {
                    // The row counter restarts for each field, so every column lines up with the
                    // rows in walk order.
                    var index = EmbeddedData.ReadInt32(6919);
                    var text = oids[i];
                    // text stays fixed as the column root for the subtree test, while text2
                    // advances to the last OID returned so each GetNext moves forward.
                    var text2 = text;
                    ScanValue next;
                    while (true)
                    {
                        if (cancellationToken.IsCancellationRequested)
                        {
                            return;
                        }
                        try
                        {
                            next = snmp.GetNextEx(oidPrefix + text2);
                            if (next?.Value == null)
                            {
                                break;
                            }

                            // The walk ends once the returned OID no longer contains the root
                            // text, that is, once it has left this column.
                            if (!next.ObjectIdentifier.ToString().Contains(text))
                            {
                                break;
                            }

                            text2 = next.ObjectIdentifier.ToString();
                            if (index >= list.Count)
                            {
                                // New rows take the key set of one existing row, so they carry the
                                // same fields as the others.
                                list.Add(new PrinterAuditData(array[EmbeddedData.ReadInt32(6923)].Keys));
                            }

                            if (fields[i] == AuditField.DateTime)
                            {
                                // The raw unsigned reading is divided by an embedded divisor and
                                // added as seconds to bootTime. Readings below the threshold,
                                // unparseable readings, or a missing bootTime leave the field
                                // unset.
                                if (uint.TryParse(next.Value.ToString(), out var result) && bootTime.HasValue && result >= (uint)EmbeddedData.ReadInt32(6935))
                                {
                                    list[index][fields[i]] = bootTime.Value.AddSeconds(result / EmbeddedData.ReadDouble(6939));
                                }
                            }
                            else
                            {
                                if (fields[i] == AuditField.ConsumableDescription)
                                {
                                    // Decoded from the raw bytes with responseEncoding instead of
                                    // using Value, then passed through DecodeRegexBytes. An empty
                                    // result leaves the field unset.
                                    var @string = responseEncoding.GetString(next.ValueByte);
                                    if (!string.IsNullOrEmpty(@string))
                                    {
                                        list[index][fields[i]] = PrinterAuditHelpers.DecodeRegexBytes(@string, responseEncoding);
                                    }
                                }
                                else
                                {
                                    list[index][fields[i]] = next.Value;
                                }
                            }

                            // Both ConsumableDescription and ConsumableNumber must be in fields.
                            // Otherwise IndexOf returns -1, the indexing throws, and the catch
                            // ends this field's walk.
                            if (list[index] != null && list[index][fields[Array.IndexOf(fields, AuditField.ConsumableDescription)]] == null)
                            {
                                // Takes the OID text after the last embedded separator character,
                                // shifted by an embedded offset, and uses it as the row number.
                                var text3 = next.ObjectIdentifier.ToString().Substring(next.ObjectIdentifier.ToString().LastIndexOf((char)EmbeddedData.ReadInt32(6955)) + EmbeddedData.ReadInt32(6959));
                                var result2 = index;
                                // TryParse overwrites the index seed, so the number field is only
                                // written when the parse succeeds.
                                if (int.TryParse(text3, out result2))
                                {
                                    list[index][fields[Array.IndexOf(fields, AuditField.ConsumableNumber)]] = result2;
                                }
                            }

                            flag = EmbeddedData.ReadInt32(6967) != 0;
                            index += EmbeddedData.ReadInt32(6971);
                        }
                        catch (Exception)
                        {
                            break;
                        }
                        if (next.Value == null)
                        {
                            break;
                        }
                        if (!next.ObjectIdentifier.ToString().Contains(text))
                        {
                            break;
                        }
                    }
                    // Ends the single pass of the outer while, so the for loop goes on to the next
                    // field.
                    break;
                }
            }
            // Rows whose trimmed max-capacity text equals the encoded value are gathered first and
            // removed afterwards, because removing inside the foreach over list would throw.
            var list2 = new List<PrinterAuditData>();
            foreach (var item in list)
            {
                if (item[AuditField.ConsumableMaxCapacity] == null)
                {
                    continue;
                }

                if (item[AuditField.ConsumableMaxCapacity].ToString().Trim().Equals(EncodedStrings.DecodeString(19034)))
                {
                    list2.Add(item);
                }
            }
            foreach (var item2 in list2)
            {
                list.Remove(item2);
            }

            // The group is written back only if the flag was set. Otherwise it is removed from
            // SubGroups entirely.
            if (flag)
            {
                auditData.SubGroups[group] = list.ToArray();
            }
            else
            {
                auditData.SubGroups.Remove(group);
            }
        }

        /// <summary>
        /// Applies the same keep-or-remove step without walking. An embedded flag decides whether
        /// the group's rows are written back as a fresh array or the group is removed.
        /// </summary>
        private static void FinalizeSubGroup(AuditGroup group, AuditField[] fields, string[] oids, IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData auditData)
        {
            // quick exit
            if (!auditData.SubGroups.TryGetValue(group, out var array))
            {
                return;
            }

            var list = new List<PrinterAuditData>(array);
            var flag = EmbeddedData.ReadInt32(7063) != 0;
            if (flag)
            {
                auditData.SubGroups[group] = list.ToArray();
            }
            else
            {
                auditData.SubGroups.Remove(group);
            }
        }

        /// <summary>
        /// For Toner and OpcUnit rows of BaseConsumable, reads a consumable ID at an SNMP index
        /// taken from num. num advances only for those rows, so it counts toner and OPC rows, not
        /// all rows. The loop stops at the first row that lacks a description or a current level.
        /// </summary>
        private void ReadConsumableLevels(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData auditData)
        {
            // quick exit
            if (!auditData.SubGroups.TryGetValue(AuditGroup.BaseConsumable, out var array))
            {
                return;
            }

            var num = EmbeddedData.ReadInt32(7703);
            try
            {
                foreach (var printerAuditData in array)
                {
                    if (!printerAuditData.HasField(AuditField.ConsumableDescription))
                    {
                        break;
                    }

                    if (!printerAuditData.HasField(AuditField.ConsumableCurrentLevel))
                    {
                        break;
                    }

                    // The parse and a missing ConsumableType both sit outside the inner try. A
                    // failure here is caught by the outer catch, which ends the whole loop.
                    var consumableTypes = (ConsumableTypes)Enum.Parse(typeof(ConsumableTypes), printerAuditData[AuditField.ConsumableType].ToString(), EmbeddedData.ReadInt32(7723) != 0);
                    if (consumableTypes != ConsumableTypes.Toner && consumableTypes != ConsumableTypes.OpcUnit)
                    {
                        continue;
                    }
                    num += EmbeddedData.ReadInt32(7735);
                    try
                    {
                        // An existing ID at or above the threshold skips the read and writes an
                        // embedded value into an embedded field. The int cast requires a boxed
                        // int, and any other type throws into the inner catch.
                        if (printerAuditData[AuditField.ConsumableId] != null && (int)printerAuditData[AuditField.ConsumableId] >= EmbeddedData.ReadInt32(7747))
                        {
                            printerAuditData[(AuditField)EmbeddedData.ReadInt32(7751)] = EmbeddedData.ReadInt32(7755);
                            continue;
                        }

                        // The OID is the prefix followed by the encoded template formatted with
                        // num.
                        var subidx_getvalue = snmp.GetEx(oidPrefix + string.Format(EncodedStrings.DecodeString(22892), num));
                        if (subidx_getvalue?.Value != null)
                        {
                            printerAuditData[AuditField.ConsumableId] = subidx_getvalue.Value;
                            logger.Log((LogLevel)EmbeddedData.ReadInt32(7763), string.Format(EncodedStrings.DecodeString(22965), printerAuditData[AuditField.ConsumableId]), Array.Empty<object>());
                            // IDs outside the embedded bounds are stored but trigger no further
                            // field changes.
                            if ((int)printerAuditData[AuditField.ConsumableId] < EmbeddedData.ReadInt32(7775))
                            {
                                continue;
                            }

                            if ((int)printerAuditData[AuditField.ConsumableId] > EmbeddedData.ReadInt32(7783))
                            {
                                continue;
                            }

                            // For an ID within bounds, copies one field into another and sets a
                            // third field to an embedded value.
                            printerAuditData[(AuditField)EmbeddedData.ReadInt32(7787)] = printerAuditData[(AuditField)EmbeddedData.ReadInt32(7791)];
                            printerAuditData[(AuditField)EmbeddedData.ReadInt32(7795)] = EmbeddedData.ReadInt32(7799);
                        }
                    }
                    catch (Exception arg)
                    {
                        // Failures on a single row are logged, and the loop goes on to the next
                        // row.
                        logger.Log((LogLevel)EmbeddedData.ReadInt32(7803), string.Format(EncodedStrings.DecodeString(23090), arg), Array.Empty<object>());
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Log((LogLevel)EmbeddedData.ReadInt32(7811), string.Format(EncodedStrings.DecodeString(23292), ex), Array.Empty<object>());
            }
        }

        /// <summary>
        /// Brand is tested with a lower-case Contains and Model with a lower-case StartsWith. A
        /// match gives one candidate OID, otherwise two are tried. The first candidate that yields
        /// a non-empty name from ReadModelName overwrites Model; if none does, Model is unchanged.
        /// </summary>
        private static void ReadFirstAvailableValue(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData auditData, CancellationToken cancellationToken)
        {
            var list = new List<string>();
            if (auditData[AuditField.Brand] != null && auditData[AuditField.Brand].ToString().ToLower().Contains(EncodedStrings.DecodeString(23430))
                && auditData[AuditField.Model] != null && auditData[AuditField.Model].ToString().ToLower().StartsWith(EncodedStrings.DecodeString(23445)))
            {
                list.Add(EncodedStrings.DecodeString(23450));
            }
            else
            {
                list.Add(EncodedStrings.DecodeString(23495));
                list.Add(EncodedStrings.DecodeString(23534));
            }

            var oid = ReadModelIndex(snmp, oidPrefix, EncodedStrings.DecodeString(23587), cancellationToken);

            foreach (var item in list)
            {
                var result = ReadModelName(snmp, oidPrefix, item, oid, cancellationToken);
                if (!string.IsNullOrEmpty(result))
                {
                    auditData[AuditField.Model] = result;
                    break;
                }
            }
        }

        /// <summary>
        /// Always returns a new array and leaves response untouched. The first patternMap key whose
        /// regex matches brandAndModel decides whether that copy is reversed. If no key matches,
        /// the copy is returned in order.
        /// </summary>
        public byte[] TransformResponseBytes(PrinterAuditData auditData, byte[] response)
        {
            byte[] array;
            // A null brand or model becomes an empty string, so the concatenation and the tests
            // below still work.
            var brand = ((auditData[AuditField.Brand] != null) ? auditData[AuditField.Brand].ToString() : "");
            var model = ((auditData[AuditField.Model] != null) ? auditData[AuditField.Model].ToString() : "");
            var brandAndModel = brand + model;
            // The marker test uses the upper-cased text, while the regexes below are tried against
            // the original case.
            if (brandAndModel.ToUpper().Contains(EncodedStrings.DecodeString(4433)) && response.Length > EmbeddedData.ReadInt32(7851))
            {
                array = new byte[EmbeddedData.ReadInt32(7855)];
                // Brands with the marker and long enough responses keep only a tail segment of the
                // response. All other responses are copied whole.
                Buffer.BlockCopy(response, response.Length - EmbeddedData.ReadInt32(7859), array, EmbeddedData.ReadInt32(7863), EmbeddedData.ReadInt32(7867));
            }
            else
            {
                array = new byte[response.Length];
                response.CopyTo(array, EmbeddedData.ReadInt32(7871));
            }
            foreach (string key in patternMap.Keys)
            {
                var regex = new Regex(key, (RegexOptions)EmbeddedData.ReadInt32(7875));
                if (regex.IsMatch(brandAndModel))
                {
                    var text3 = (string)patternMap[key];
                    // Builds the single separator character that Split uses to turn the map value
                    // into a list of models.
                    var array3 = new char[EmbeddedData.ReadInt32(7879)];
                    array3[EmbeddedData.ReadInt32(7883)] = (char)EmbeddedData.ReadInt32(7887);
                    var array4 = text3.Split(array3);
                    var list = new List<string>(array4.Length);
                    list.AddRange(array4);
                    if (list[EmbeddedData.ReadInt32(7891)].Contains(EncodedStrings.DecodeString(23628)))
                    {
                        list[EmbeddedData.ReadInt32(7895)] = list[EmbeddedData.ReadInt32(7899)].Replace(EncodedStrings.DecodeString(23628), "");
                        // When the marker is present the rule is inverted: bytes are reversed only
                        // if the model is listed.
                        if (!list.Contains(model))
                        {
                            break;
                        }

                        Array.Reverse(array);
                        break;
                    }

                    // Without the marker, bytes are reversed only if the model is not listed.
                    // Either way, only the first matching key is acted on.
                    if (list.Contains(model))
                    {
                        break;
                    }

                    Array.Reverse(array);
                    break;
                }
            }
            return array;
        }

        /// <summary>
        /// Makes up to three reads of the formatted OID: GetEx at the current timeout, then Get at
        /// the timeout times one embedded multiplier, then Get at another. Each retry is logged
        /// with the IP and the new timeout.
        /// </summary>
        private object GetValueWithRetry(IOnsiteSnmp snmp, string oidPrefix, int index)
        {
            var timeout = snmp.Timeout;
            object result = null;
            var objectIdentifier = oidPrefix + string.Format(EncodedStrings.DecodeString(23643), index);
            try
            {
                var snmpData = snmp.GetEx(objectIdentifier);
                if (snmpData?.Value != null)
                {
                    result = snmpData.Value;
                }
                if (result != null)
                {
                    return result;
                }

                snmp.Timeout = timeout * EmbeddedData.ReadInt32(7903);
                logger.Log((LogLevel)EmbeddedData.ReadInt32(7907), EncodedStrings.DecodeString(23734) + snmp.IPAddress?.ToString() + EncodedStrings.DecodeString(14109) + snmp.Timeout, Array.Empty<object>());
                snmpData = snmp.Get(objectIdentifier);
                if (snmpData?.Value != null)
                {
                    result = snmpData.Value;
                }

                if (result != null)
                {
                    return result;
                }

                snmp.Timeout = timeout * EmbeddedData.ReadInt32(7911);
                logger.Log((LogLevel)EmbeddedData.ReadInt32(7915), EncodedStrings.DecodeString(23734) + snmp.IPAddress?.ToString() + EncodedStrings.DecodeString(14109) + snmp.Timeout, Array.Empty<object>());
                snmpData = snmp.Get(objectIdentifier);
                if (snmpData?.Value != null)
                {
                    result = snmpData.Value;
                }
            }
            catch
            {
                // NOOP
            }
            finally
            {
                // Puts the original timeout back even after an exception, so the shared snmp
                // object is not left with a raised timeout.
                snmp.Timeout = timeout;
            }

            return result;
        }
    }
}

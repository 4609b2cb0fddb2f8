/*
 * Adds at most one synthesized record to an existing printer sub-group after probing up to two
 * SNMP values under a caller-supplied OID prefix. The four Append methods share one flow: return
 * if the sub-group is missing, copy its entries into a list, build a new record with the key set
 * of one existing entry, query a first OID and, depending on a success flag, a second one. If the
 * flag ends true, they stamp the record with its position, labels and a number, and append it
 * unless ContainsMatchingRecord finds an equivalent entry. Each append writes a new array back
 * into printerData.SubGroups. SNMP exceptions and empty replies are absorbed into the flag rather
 * than rethrown.
 */
namespace PrinterAudit
{
    using System;
    using System.Collections.Generic;
    using IXMEBEX.Fallback.Onsite.Common.ScanData;
    using IXMEBEX.Fallback.Onsite.Common.Models;

    public sealed partial class PrinterAuditCollector2 : IDeviceProbe
    {
        /// <summary>
        /// Unlike the other three Append methods, the OIDs here end in an index chosen from prfx,
        /// and prfx also supplies the record's labels. If no index is chosen, no SNMP query is made
        /// and a single table read decides the flag.
        /// </summary>
        private void AppendStatusRecord(IOnsiteSnmp snmp, string iodprtentry, PrinterAuditData printerData,
            string prfx)
        {
            // A printer without this sub-group is left untouched, and no SNMP traffic happens.
            if (!printerData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(5771), out PrinterAuditData[] ioPortData))
            {
                return;
            }

            // The existing array is copied so printerData changes only at the final write-back.
            // r0c is the count before appending, so it equals the index the new record will take:
            // with 3 existing entries, r0c is 3 and the record lands at r[3].
            var r = new List<PrinterAuditData>(ioPortData);
            var r0c = r.Count;
            // The new record takes the key set of an existing entry so it has the same fields as
            // its siblings. An empty sub-group array makes this indexing throw, since there is no
            // element to read.
            var rpt = new PrinterAuditData(ioPortData[EmbeddedData.ReadInt32(5775)].Keys);
            var r1Ok = EmbeddedData.ReadInt32(5779) != 0;
            var iod = EmbeddedData.ReadInt32(5783);

            // Prefixes are compared with ordinal, case-sensitive string equality, and the first
            // match wins. A prefix matching none of the four keeps the default index from the line
            // above.
            if (prfx == EncodedStrings.DecodeString(16727))
            {
                iod = EmbeddedData.ReadInt32(5787);
            }
            else if (prfx == EncodedStrings.DecodeString(16738))
            {
                iod = EmbeddedData.ReadInt32(5791);
            }
            else if (prfx == EncodedStrings.DecodeString(16747))
            {
                iod = EmbeddedData.ReadInt32(5795);
            }
            else if (prfx == EncodedStrings.DecodeString(16762))
            {
                iod = EmbeddedData.ReadInt32(5799);
            }

            // A table value acts as the "no index" marker. An index equal to it skips both
            // queries.
            if (iod != EmbeddedData.ReadInt32(5803))
            {
                // The integer index is turned into text by string concatenation, after a separator
                // string.
                var snmpIodPrtEntry = iodprtentry + EncodedStrings.DecodeString(16775) + iod;
                try
                {
                    // A reply counts only if the result, its Value and Value's text are all
                    // non-empty. A null, an empty string or an exception each take the branch that
                    // leaves the field unset.
                    var r1 = snmp.GetEx(snmpIodPrtEntry);
                    if (r1 != null && r1.Value != null &&
                        !string.IsNullOrEmpty(r1.Value.ToString()))
                    {
                        rpt[(AuditField)EmbeddedData.ReadInt32(5807)] = r1.Value;
                        r1Ok = EmbeddedData.ReadInt32(5811) != 0;
                    }
                    else
                    {
                        r1Ok = EmbeddedData.ReadInt32(5815) != 0;
                    }
                }
                catch (Exception)
                {
                    r1Ok = EmbeddedData.ReadInt32(5819) != 0;
                }

                // The second query depends on the flag as it stands after the first query, so a
                // failed first read can stop the second from being sent.
                if (r1Ok)
                {
                    var snmpSecondOid = iodprtentry + EncodedStrings.DecodeString(16850) + iod;
                    try
                    {
                        var r2 = snmp.GetEx(snmpSecondOid);
                        if (r2 != null && r2.Value != null &&
                            !string.IsNullOrEmpty(r2.Value.ToString()))
                        {
                            // The second value goes into its own field of the same record. The
                            // flag is then set again, so the second reply alone decides whether
                            // the record is kept.
                            rpt[(AuditField)EmbeddedData.ReadInt32(5823)] = r2.Value;
                            r1Ok = EmbeddedData.ReadInt32(5827) != 0;
                        }
                        else
                        {
                            r1Ok = EmbeddedData.ReadInt32(5831) != 0;
                        }
                    }
                    catch (Exception)
                    {
                        r1Ok = EmbeddedData.ReadInt32(5835) != 0;
                    }
                }
            }
            else
            {
                r1Ok = EmbeddedData.ReadInt32(5839) != 0;
            }

            // A record is stamped and added only when the flag is true after the queries.
            // Otherwise the method returns with the sub-group unchanged.
            if (r1Ok)
            {
                rpt[(AuditField)EmbeddedData.ReadInt32(5843)] = r0c;
                // ToLower uses the current culture, so the stored label can differ between
                // machines for some characters.
                rpt[(AuditField)EmbeddedData.ReadInt32(5847)] = prfx.ToLower();
                rpt[(AuditField)EmbeddedData.ReadInt32(5851)] = prfx + EncodedStrings.DecodeString(16925);
                rpt[(AuditField)EmbeddedData.ReadInt32(5855)] = EmbeddedData.ReadInt32(5859);
                // The dedupe check compares the new record against the sub-group array currently
                // in printerData, using a group string from the table.
                if (!ContainsMatchingRecord(printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(5863)], rpt, EncodedStrings.DecodeString(16936)))
                {
                    r.Add(rpt);
                    // The dictionary entry is replaced with a new array, so a later call on the
                    // same printerData sees one more entry and computes a larger r0c.
                    printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(5867)] = r.ToArray();
                }
            }
        }

        /// <summary>
        /// Same flow as AppendStatusRecord, but both OIDs use fixed suffixes with no index, and the
        /// labels are constants instead of coming from a prefix.
        /// </summary>
        private void AppendCounterRecord(IOnsiteSnmp snmp, string iodprtentry, PrinterAuditData printerData)
        {
            if (!printerData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(5871), out PrinterAuditData[] ioPortData))
            {
                return;
            }

            var r = new List<PrinterAuditData>(ioPortData);
            var r0c = r.Count;
            var rpt = new PrinterAuditData(ioPortData[EmbeddedData.ReadInt32(5875)].Keys);
            var r1Ok = EmbeddedData.ReadInt32(5879) != 0;

            // The OID is iodprtentry plus a fixed suffix. Nothing is appended after it.
            var snmpIodPrtEntry = iodprtentry + EncodedStrings.DecodeString(16945);
            try
            {
                var r1 = snmp.GetEx(snmpIodPrtEntry);
                if (r1 != null && r1.Value != null && !string.IsNullOrEmpty(r1.Value.ToString()))
                {
                    rpt[(AuditField)EmbeddedData.ReadInt32(5883)] = r1.Value;
                    r1Ok = EmbeddedData.ReadInt32(5887) != 0;
                }
                else
                {
                    r1Ok = EmbeddedData.ReadInt32(5891) != 0;
                }
            }
            catch (Exception)
            {
                r1Ok = EmbeddedData.ReadInt32(5895) != 0;
            }

            // As in the status path, the second query runs only if the flag is true after the
            // first.
            if (r1Ok)
            {
                var snmpSecondOid = iodprtentry + EncodedStrings.DecodeString(17022);
                try
                {
                    var r2 = snmp.GetEx(snmpSecondOid);
                    if (r2 != null && r2.Value != null && !string.IsNullOrEmpty(r2.Value.ToString()))
                    {
                        rpt[(AuditField)EmbeddedData.ReadInt32(5899)] = r2.Value;
                        r1Ok = EmbeddedData.ReadInt32(5903) != 0;
                    }
                    else
                    {
                        r1Ok = EmbeddedData.ReadInt32(5907) != 0;
                    }
                }
                catch (Exception)
                {
                    r1Ok = EmbeddedData.ReadInt32(5911) != 0;
                }
            }

            if (r1Ok)
            {
                rpt[(AuditField)EmbeddedData.ReadInt32(5915)] = r0c;
                // The same constant string is used as the label here and as the dedupe group
                // below, so the label and the group test refer to the same text.
                rpt[(AuditField)EmbeddedData.ReadInt32(5919)] = EncodedStrings.DecodeString(17099);
                rpt[(AuditField)EmbeddedData.ReadInt32(5923)] = EmbeddedData.ReadInt32(5927);
                // A match on an existing entry drops the new record and leaves the sub-group array
                // as it was.
                if (!ContainsMatchingRecord(printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(5931)], rpt, EncodedStrings.DecodeString(17099)))
                {
                    r.Add(rpt);
                    printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(5935)] = r.ToArray();
                }
            }
        }

        /// <summary>
        /// Same flow as AppendCounterRecord, with its own fixed OID suffixes, table entries and one
        /// constant string used both as the label and as the dedupe group.
        /// </summary>
        private void AppendSupplyRecord(IOnsiteSnmp snmp, string iodprtentry, PrinterAuditData printerData)
        {
            if (!printerData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(5939), out PrinterAuditData[] ioPortData))
            {
                return;
            }

            var r = new List<PrinterAuditData>(ioPortData);
            var r0c = r.Count;
            var rpt = new PrinterAuditData(ioPortData[EmbeddedData.ReadInt32(5943)].Keys);
            var r1Ok = EmbeddedData.ReadInt32(5947) != 0;

            var snmpIodPrtEntry = iodprtentry + EncodedStrings.DecodeString(17108);
            try
            {
                var r1 = snmp.GetEx(snmpIodPrtEntry);
                if (r1 != null && r1.Value != null && !string.IsNullOrEmpty(r1.Value.ToString()))
                {
                    rpt[(AuditField)EmbeddedData.ReadInt32(5951)] = r1.Value;
                    r1Ok = EmbeddedData.ReadInt32(5955) != 0;
                }
                else
                {
                    r1Ok = EmbeddedData.ReadInt32(5959) != 0;
                }
            }
            catch (Exception)
            {
                r1Ok = EmbeddedData.ReadInt32(5963) != 0;
            }

            // The second query depends on the flag left by the first query.
            if (r1Ok)
            {
                var snmpSecondOid = iodprtentry + EncodedStrings.DecodeString(17185);
                try
                {
                    var r2 = snmp.GetEx(snmpSecondOid);
                    if (r2 != null && r2.Value != null && !string.IsNullOrEmpty(r2.Value.ToString()))
                    {
                        rpt[(AuditField)EmbeddedData.ReadInt32(5967)] = r2.Value;
                        r1Ok = EmbeddedData.ReadInt32(5971) != 0;
                    }
                    else
                    {
                        r1Ok = EmbeddedData.ReadInt32(5975) != 0;
                    }
                }
                catch (Exception)
                {
                    r1Ok = EmbeddedData.ReadInt32(5979) != 0;
                }
            }

            if (r1Ok)
            {
                rpt[(AuditField)EmbeddedData.ReadInt32(5983)] = r0c;
                rpt[(AuditField)EmbeddedData.ReadInt32(5987)] = EncodedStrings.DecodeString(17262);
                rpt[(AuditField)EmbeddedData.ReadInt32(5991)] = EmbeddedData.ReadInt32(5995);
                // If no match is found, the record is appended at position r0c and the array is
                // written back.
                if (!ContainsMatchingRecord(printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(5999)], rpt, EncodedStrings.DecodeString(17262)))
                {
                    r.Add(rpt);
                    printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(6003)] = r.ToArray();
                }
            }
        }

        /// <summary>
        /// Same flow as AppendCounterRecord, except that the stored label and the dedupe group
        /// string come from two separate decoded strings.
        /// </summary>
        private void AppendPageRecord(IOnsiteSnmp snmp, string iodprtentry, PrinterAuditData printerData)
        {
            if (!printerData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(6007), out PrinterAuditData[] ioPortData))
            {
                return;
            }

            var r = new List<PrinterAuditData>(ioPortData);
            var r0c = r.Count;
            var rpt = new PrinterAuditData(ioPortData[EmbeddedData.ReadInt32(6011)].Keys);
            var r1Ok = EmbeddedData.ReadInt32(6015) != 0;

            var snmpIodPrtEntry = iodprtentry + EncodedStrings.DecodeString(17273);
            try
            {
                var r1 = snmp.GetEx(snmpIodPrtEntry);
                if (r1 != null && r1.Value != null && !string.IsNullOrEmpty(r1.Value.ToString()))
                {
                    rpt[(AuditField)EmbeddedData.ReadInt32(6019)] = r1.Value;
                    r1Ok = EmbeddedData.ReadInt32(6023) != 0;
                }
                else
                {
                    r1Ok = EmbeddedData.ReadInt32(6027) != 0;
                }
            }
            catch (Exception)
            {
                r1Ok = EmbeddedData.ReadInt32(6031) != 0;
            }

            // As in the other paths, a failed or empty first reply can stop the second query.
            if (r1Ok)
            {
                var snmpSecondOid = iodprtentry + EncodedStrings.DecodeString(17350);
                try
                {
                    var r2 = snmp.GetEx(snmpSecondOid);
                    if (r2 != null && r2.Value != null && !string.IsNullOrEmpty(r2.Value.ToString()))
                    {
                        rpt[(AuditField)EmbeddedData.ReadInt32(6035)] = r2.Value;
                        r1Ok = EmbeddedData.ReadInt32(6039) != 0;
                    }
                    else
                    {
                        r1Ok = EmbeddedData.ReadInt32(6043) != 0;
                    }
                }
                catch (Exception)
                {
                    r1Ok = EmbeddedData.ReadInt32(6047) != 0;
                }
            }

            if (r1Ok)
            {
                rpt[(AuditField)EmbeddedData.ReadInt32(6051)] = r0c;
                rpt[(AuditField)EmbeddedData.ReadInt32(6055)] = EncodedStrings.DecodeString(17427);
                rpt[(AuditField)EmbeddedData.ReadInt32(6059)] = EmbeddedData.ReadInt32(6063);
                // The group string passed here is not the label written just above.
                if (!ContainsMatchingRecord(printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(6067)], rpt, EncodedStrings.DecodeString(17450)))
                {
                    r.Add(rpt);
                    printerData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(6071)] = r.ToArray();
                }
            }
        }

        /// <summary>
        /// Returns true on the first entry in temp that passes a chain of field checks against the
        /// candidate. A null array, a null or empty group, or no passing entry gives false. Text
        /// checks lower-case both sides and test containment. The equality step uses exact,
        /// case-sensitive string comparison.
        /// </summary>
        private bool ContainsMatchingRecord(PrinterAuditData[] temp, PrinterAuditData printerAuditDataEx, string group)
        {
            if (temp != null)
            {
                var ifound = false;
                foreach (var p in temp)
                {
                    // With a null or empty group the loop body does nothing, so ifound stays false
                    // for every entry.
                    if (!string.IsNullOrEmpty(group))
                    {
                        // The entry's field text, lower-cased, must contain the lower-cased group
                        // as a substring: text "Input tray" contains group "tray".
                        if (p[(AuditField)EmbeddedData.ReadInt32(6083)] != null && p[(AuditField)EmbeddedData.ReadInt32(6087)].ToString().ToLower()
                                .Contains(group.ToLower()))
                        {
                            if (p[(AuditField)EmbeddedData.ReadInt32(6091)] != null)
                            {
                                if (printerAuditDataEx[(AuditField)EmbeddedData.ReadInt32(6095)] != null)
                                {
                                    // This step needs an exact, case-sensitive match of the two
                                    // string forms, unlike the containment checks around it.
                                    if (p[(AuditField)EmbeddedData.ReadInt32(6099)].ToString()
                                        .Equals(printerAuditDataEx[(AuditField)EmbeddedData.ReadInt32(6103)].ToString()))
                                    {
                                        // If the candidate has no value in this last field,
                                        // matching on the earlier checks is enough.
                                        if (printerAuditDataEx[(AuditField)EmbeddedData.ReadInt32(6107)] != null)
                                        {
                                            if (p[(AuditField)EmbeddedData.ReadInt32(6115)] != null)
                                            {
                                                // Otherwise the entry's text must contain the
                                                // candidate's text, ignoring case through
                                                // lower-casing. An entry whose field is null fails
                                                // this step.
                                                if (p[(AuditField)EmbeddedData.ReadInt32(6119)].ToString().ToLower().Contains(
                                                    printerAuditDataEx[(AuditField)EmbeddedData.ReadInt32(6123)].ToString().ToLower()))
                                                {
                                                    ifound = true;
                                                    break;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            ifound = true;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // ifound is true only if a break was taken inside the loop.
                return ifound;
            }

            // A null sub-group array is treated as "no match", so the caller appends.
            return false;
        }
    }
}

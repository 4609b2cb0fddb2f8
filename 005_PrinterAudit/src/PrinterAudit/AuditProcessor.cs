/*
 * Reads printer supply data over SNMP and rewrites the supply subgroup of a PrinterAuditData
 * record in place. TryReadDevice runs a fixed sequence. ReadSupplyIndex walks one SNMP table into
 * a list of integers, and engine serials are cleared. GetCartridgeDetails walks a second table and
 * adjusts per-supply levels. Duplicates are dropped, names and serials are formatted,
 * CartridgeWriter may process the groups, and SetSubGroupIndex numbers what remains. The list from
 * ReadSupplyIndex is shared by GetCartridgeDetails and CartridgeWriter, and every instance shares
 * the static toner-line table. ContainsFlag is a separate static probe that reads indexed SNMP
 * values and tests one bit of each.
 */
using DataConversion;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.Helpers;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using Zenvivia.Printing.PrinterProcessors.StuffedCartridges;

namespace PrinterAudit
{
    /// <summary>
    /// Implements IDeviceProbe with an explicit interface method, so TryReadDevice is reachable
    /// only through an IDeviceProbe reference. FormatEntries, TrimValues and ContainsFlag are
    /// public and can be called directly.
    /// </summary>
    public sealed class AuditProcessor : IDeviceProbe
    {
        /// <summary>
        /// Loaded once during type initialization from an embedded resource whose name joins the
        /// scan-settings prefix with a decoded suffix. MapTonerLine reads it as a map from joined
        /// key strings to string arrays. A failure here surfaces as a TypeInitializationException
        /// on the first use of the class.
        /// </summary>
        private static readonly Hashtable tonerLineTable = PrinterAuditHelpers.LoadEmbeddedResource<Hashtable>(PrinterAuditHelpers.ScanSettingsName + EncodedStrings.DecodeString(12250));

        /// <summary>
        /// The caller's dictionary object, so entries that CartridgeWriter adds or changes are
        /// visible to the caller. When it is null, TryReadDevice skips the CartridgeWriter step.
        /// </summary>
        SerializableDictionary<String, StuffedCartridge> stuffedCartridges;
        /// <summary>
        /// Receives the messages from every catch block in the instance methods. The static
        /// ContainsFlag takes its own logger parameter instead.
        /// </summary>
        ILogger logger;

        /// <summary>
        /// The ref modifier matters only during the call. The field holds a copy of the reference,
        /// so later reassigning the caller's variable does not reach this instance, while changes
        /// to the dictionary's contents are shared. Neither argument is checked for null here.
        /// </summary>
        public AuditProcessor(ref SerializableDictionary<String, StuffedCartridge> stuffedCartridges, ILogger logger)
        {
            this.logger = logger;
            this.stuffedCartridges = stuffedCartridges;
        }

        /// <summary>
        /// Runs the whole supply pipeline on auditData, and each step reads and rewrites the
        /// subgroup left by the step before, so their order matters. An exception that escapes a
        /// step is logged by the catch below and skips the remaining steps. Steps with their own
        /// try/catch log the error and let the pipeline continue.
        /// </summary>
        bool IDeviceProbe.TryReadDevice(IOnsiteSnmp snmp, string community, PrinterAuditData auditData, int attempt, string description, String[] supplySearch, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> supplyIndexes, CancellationToken cancelToken)
        {
            try
            {
                // A null record is left alone, and control goes straight to the return value.
                if (auditData != null)
                {
                    // Called first because its list is used twice later, by GetCartridgeDetails
                    // and by CartridgeWriter. The list is empty when the record has no supply
                    // subgroup and null when cancellation is seen mid-walk. GetCartridgeDetails
                    // checks for null before indexing it.
                    var supplyIndex = ReadSupplyIndex(snmp, community, auditData, description, cancelToken);
                    // Runs on the supplies exactly as read, before GetCartridgeDetails or any
                    // removal, so every reported supply is checked.
                    ClearContaminatedEngineSerials(auditData);
                    GetCartridgeDetails(snmp, community, auditData, supplyIndex, description, cancelToken);
                    // Duplicate removal comes after the level pass and before formatting, so
                    // FormatEntries builds names and counters only for the supplies that are kept.
                    RemoveDuplicateSupplies(auditData);
                    FormatEntries(auditData);
                    // Has its own try/catch, so a failure here is logged without stopping
                    // CartridgeWriter or the numbering step.
                    RemoveDeviceSerialFromCartridges(description, auditData);

                    if (stuffedCartridges != null)
                    {
                        // The writer gets the raw list from ReadSupplyIndex, which may be null
                        // after cancellation.
                        var writer = new CartridgeWriter(stuffedCartridges, supplyIndex, logger);
                        writer.ProcessAuditGroups(snmp, community, auditData);
                    }

                    // Numbering runs last so each stored position matches the supply array after
                    // duplicate removal and CartridgeWriter. This step has no catch of its own.
                    SetSubGroupIndex(auditData);
                }
            }
            catch (Exception ex)
            {
                // Logs the whole exception including its message, whereas the helper methods log
                // only the stack trace.
                logger.Log((LogLevel)EmbeddedData.ReadInt32(2771), string.Format(EncodedStrings.DecodeString(10312), ex));
            }

            // The result is read from embedded data and does not depend on whether any step above
            // succeeded or threw.
            return EmbeddedData.ReadInt32(2775) != 0;
        }

        /// <summary>
        /// Rewrites cartridge serials only for devices whose description starts with one decoded
        /// prefix; other descriptions return at once. The serial is lower-cased for the comparison,
        /// and that lower-cased form is what gets written back.
        /// </summary>
        private void RemoveDeviceSerialFromCartridges(string description, PrinterAuditData auditData)
        {
            try
            {
                if (!description.StartsWith(EncodedStrings.DecodeString(10319)))
                {
                    return;
                }

                PrinterAuditData[] subGroups;
                if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(2779), out subGroups))
                {
                    foreach (PrinterAuditData e in subGroups)
                    {
                        string serialNo = ((object)e[(AuditField)EmbeddedData.ReadInt32(2787)])?.ToString();
                        string deviceSerialNo = ((object)e[(AuditField)EmbeddedData.ReadInt32(2791)])?.ToString();
                        // Supplies missing either serial are left untouched.
                        if (serialNo != null && deviceSerialNo != null)
                        {
                            serialNo = serialNo.ToLower();
                            deviceSerialNo = deviceSerialNo.ToLower();
                            // The containment test ignores case because both sides were lowered.
                            // The rewrite happens only when the cartridge serial does not contain
                            // the device serial; otherwise the field keeps its original text and
                            // case.
                            if (!serialNo.Contains(deviceSerialNo))
                            {
                                // Removes every occurrence of one decoded substring by replacing
                                // it with nothing.
                                e[(AuditField)EmbeddedData.ReadInt32(2795)] = serialNo.Replace(EncodedStrings.DecodeString(10362), "");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure part-way leaves earlier supplies rewritten and later ones untouched.
                logger.Log((LogLevel)EmbeddedData.ReadInt32(2803), string.Format(EncodedStrings.DecodeString(10387), ex.StackTrace));
            }
        }

        /// <summary>
        /// Writes an embedded integer into one field of each supply that IsSerialContaminated
        /// flags. Exceptions are logged, and supplies handled before the failure keep their change.
        /// </summary>
        private void ClearContaminatedEngineSerials(PrinterAuditData auditData)
        {
            try
            {
                PrinterAuditData[] subGroups;
                if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(2807), out subGroups))
                {
                    foreach (PrinterAuditData e in subGroups)
                    {
                        if (IsSerialContaminated(auditData, e))
                        {
                            e[(AuditField)EmbeddedData.ReadInt32(2815)] = EmbeddedData.ReadInt32(2819);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Log((LogLevel)EmbeddedData.ReadInt32(2827), string.Format(EncodedStrings.DecodeString(10476), ex.StackTrace));
            }
        }

        /// <summary>
        /// Decides from the device record and one supply field whether the supply counts as
        /// contaminated. Early exits return embedded results in three cases: either device field is
        /// absent or null, either string is empty, or the supply field holds a nonzero int.
        /// Otherwise the answer depends on a decoded marker in the device serial and on which
        /// decoded substrings the product line contains.
        /// </summary>
        private bool IsSerialContaminated(PrinterAuditData auditData, PrinterAuditData supply)
        {
            if (!auditData.HasField((AuditField)EmbeddedData.ReadInt32(2831)) || auditData[(AuditField)EmbeddedData.ReadInt32(2835)] == null || !auditData.HasField((AuditField)EmbeddedData.ReadInt32(2839)) || auditData[(AuditField)EmbeddedData.ReadInt32(2843)] == null)
            {
                return EmbeddedData.ReadInt32(2847) != 0;
            }

            string deviceSerial = ((object)auditData[(AuditField)EmbeddedData.ReadInt32(2851)]).ToString();
            string productLine = ((object)auditData[(AuditField)EmbeddedData.ReadInt32(2855)]).ToString();
            // When set, this field is unboxed as int, so it must hold an int. A null value passes
            // on to the string tests.
            object supplyValue = supply[(AuditField)EmbeddedData.ReadInt32(2859)];
            if (string.IsNullOrEmpty(deviceSerial) || string.IsNullOrEmpty(productLine) || (supplyValue != null && (int)supplyValue != 0))
            {
                return EmbeddedData.ReadInt32(2863) != 0;
            }

            // Both device strings are lowered before each Contains test, so matching ignores the
            // case of the device values.
            if (deviceSerial.ToLower().Contains(EncodedStrings.DecodeString(10547)))
            {
                // If the product line contains any of the first four substrings, the embedded
                // result below is returned. If it contains none of them, the answer is whether it
                // contains the fifth.
                if (!productLine.ToLower().Contains(EncodedStrings.DecodeString(10558)))
                {
                    if (!productLine.ToLower().Contains(EncodedStrings.DecodeString(10571)))
                    {
                        if (!productLine.ToLower().Contains(EncodedStrings.DecodeString(10584)))
                        {
                            if (!productLine.ToLower().Contains(EncodedStrings.DecodeString(10597)))
                            {
                                return productLine.ToLower().Contains(EncodedStrings.DecodeString(10610));
                            }
                        }
                    }
                }

                return EmbeddedData.ReadInt32(2867) != 0;
            }

            // A device serial without the marker gets a separate embedded result.
            return EmbeddedData.ReadInt32(2871) != 0;
        }

        /// <summary>
        /// Writes each visited supply's array position into one of its fields, with the loop's
        /// start and step taken from embedded data. It reads the subgroup array as it stands, so it
        /// must run after anything that replaces it.
        /// </summary>
        private void SetSubGroupIndex(PrinterAuditData auditData)
        {
            PrinterAuditData[] subGroups;
            if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(2875), out subGroups))
            {
                for (int i = EmbeddedData.ReadInt32(2879); i < subGroups.Length; i += EmbeddedData.ReadInt32(2887))
                {
                    subGroups[i][(AuditField)EmbeddedData.ReadInt32(2883)] = i;
                }
            }
        }

        /// <summary>
        /// Groups supplies by a key built from two fields joined with a decoded separator, then
        /// asks SelectDuplicatesToRemove which members of each group to drop. Supplies whose two
        /// checked fields are not both set are never grouped, so they are always kept.
        /// </summary>
        private void RemoveDuplicateSupplies(PrinterAuditData auditData)
        {
            PrinterAuditData[] subGroups;
            if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(2891), out subGroups))
            {
                var suppliesByKey = new Dictionary<string, List<PrinterAuditData>>();
                List<PrinterAuditData> toRemove;
                foreach (PrinterAuditData supply in subGroups)
                {
                    if (supply[(AuditField)EmbeddedData.ReadInt32(2899)] != null)
                    {
                        if (supply[(AuditField)EmbeddedData.ReadInt32(2903)] != null)
                        {
                            var key = ((object)supply[(AuditField)EmbeddedData.ReadInt32(2907)]).ToString() + EncodedStrings.DecodeString(10623) + ((object)supply[(AuditField)EmbeddedData.ReadInt32(2911)]).ToString();
                            // A new key starts a one-element list and repeats are appended in
                            // array order. Positions inside a group therefore follow the original
                            // supply order, which SelectDuplicatesToRemove relies on when it picks
                            // members by index.
                            if (!suppliesByKey.ContainsKey(key))
                            {
                                suppliesByKey[key] = new List<PrinterAuditData>();
                                suppliesByKey[key].Add(supply);
                            }
                            else
                            {
                                suppliesByKey[key].Add(supply);
                            }
                        }
                    }
                }

                toRemove = new List<PrinterAuditData>();
                foreach (string key in suppliesByKey.Keys)
                {
                    var group = suppliesByKey[key];
                    SelectDuplicatesToRemove(toRemove, group);
                }

                // Rebuilding from the original array keeps the surviving supplies in their
                // reported order.
                var remaining = new List<PrinterAuditData>(subGroups);
                foreach (PrinterAuditData supply in toRemove)
                {
                    // List.Remove drops the first element equal to the queued supply, so each
                    // queued entry removes at most one supply.
                    remaining.Remove(supply);
                }

                // The subgroup array is replaced rather than edited, so code holding the old array
                // still sees the removed supplies.
                auditData.SubGroups[(AuditGroup)EmbeddedData.ReadInt32(2919)] = remaining.ToArray();
            }
        }

        /// <summary>
        /// Returns one embedded result when the status field is set and its int value lies between
        /// two embedded bounds, both inclusive, and another result otherwise. The field is unboxed
        /// as int, so a non-int value throws.
        /// </summary>
        private static bool IsStatusInRange(PrinterAuditData supply)
        {
            if (supply[(AuditField)EmbeddedData.ReadInt32(2923)] != null && (int)supply[(AuditField)EmbeddedData.ReadInt32(2927)] >= EmbeddedData.ReadInt32(2931) && (int)supply[(AuditField)EmbeddedData.ReadInt32(2935)] <= EmbeddedData.ReadInt32(2939))
            {
                return EmbeddedData.ReadInt32(2943) != 0;
            }

            return EmbeddedData.ReadInt32(2947) != 0;
        }

        /// <summary>
        /// Same pattern as IsStatusInRange but with only an inclusive lower bound.
        /// </summary>
        private static bool IsStatusAtLeast(PrinterAuditData supply)
        {
            if (supply[(AuditField)EmbeddedData.ReadInt32(2951)] != null && (int)supply[(AuditField)EmbeddedData.ReadInt32(2955)] >= EmbeddedData.ReadInt32(2959))
            {
                return EmbeddedData.ReadInt32(2963) != 0;
            }

            return EmbeddedData.ReadInt32(2967) != 0;
        }

        /// <summary>
        /// Returns one embedded result when the field is set and another when it is null.
        /// </summary>
        private static bool HasStatus(PrinterAuditData supply)
        {
            if (supply[(AuditField)EmbeddedData.ReadInt32(2971)] != null)
            {
                return EmbeddedData.ReadInt32(2975) != 0;
            }

            return EmbeddedData.ReadInt32(2979) != 0;
        }

        /// <summary>
        /// Only groups whose size equals an embedded count are examined; groups of any other size
        /// are left untouched. Members are compared in tiers: in-range status, then at-least status
        /// with a set status, then at-least status alone, then a set status. In each tier, if both
        /// tested members pass, the group is settled with nothing removed. If the tests split, a
        /// member chosen by embedded index is queued in toRemove, and a tier that sets either flag
        /// ends the method.
        /// </summary>
        private static void SelectDuplicatesToRemove(List<PrinterAuditData> toRemove, List<PrinterAuditData> group)
        {
            var removed = EmbeddedData.ReadInt32(2983) != 0;
            var resolved = EmbeddedData.ReadInt32(2987) != 0;
            if (group != null && group.Count == EmbeddedData.ReadInt32(2991))
            {
                if (IsStatusInRange(group[EmbeddedData.ReadInt32(2995)]))
                {
                    if (IsStatusInRange(group[EmbeddedData.ReadInt32(2999)]))
                    {
                        resolved = EmbeddedData.ReadInt32(3003) != 0;
                    }
                    else
                    {
                        toRemove.Add(group[EmbeddedData.ReadInt32(3007)]);
                        removed = EmbeddedData.ReadInt32(3011) != 0;
                    }
                }
                else if (IsStatusInRange(group[EmbeddedData.ReadInt32(3015)]))
                {
                    toRemove.Add(group[EmbeddedData.ReadInt32(3019)]);
                    removed = EmbeddedData.ReadInt32(3023) != 0;
                }

                if (removed || resolved)
                {
                    return;
                }

                // In this tier the second branch also needs the other member to have a set status
                // before anything is queued; otherwise the method moves to the next tier.
                if (IsStatusAtLeast(group[EmbeddedData.ReadInt32(3027)]) && HasStatus(group[EmbeddedData.ReadInt32(3031)]))
                {
                    if (IsStatusAtLeast(group[EmbeddedData.ReadInt32(3035)]) && HasStatus(group[EmbeddedData.ReadInt32(3039)]))
                    {
                        resolved = EmbeddedData.ReadInt32(3043) != 0;
                    }
                    else
                    {
                        toRemove.Add(group[EmbeddedData.ReadInt32(3047)]);
                        removed = EmbeddedData.ReadInt32(3051) != 0;
                    }
                }
                else if (IsStatusAtLeast(group[EmbeddedData.ReadInt32(3055)]))
                {
                    if (HasStatus(group[EmbeddedData.ReadInt32(3059)]))
                    {
                        toRemove.Add(group[EmbeddedData.ReadInt32(3063)]);
                        removed = EmbeddedData.ReadInt32(3067) != 0;
                    }
                }

                if (removed || resolved)
                {
                    return;
                }

                if (IsStatusAtLeast(group[EmbeddedData.ReadInt32(3071)]))
                {
                    if (IsStatusAtLeast(group[EmbeddedData.ReadInt32(3075)]))
                    {
                        resolved = EmbeddedData.ReadInt32(3079) != 0;
                    }
                    else
                    {
                        toRemove.Add(group[EmbeddedData.ReadInt32(3083)]);
                        removed = EmbeddedData.ReadInt32(3087) != 0;
                    }
                }
                else if (IsStatusAtLeast(group[EmbeddedData.ReadInt32(3091)]))
                {
                    toRemove.Add(group[EmbeddedData.ReadInt32(3095)]);
                    removed = EmbeddedData.ReadInt32(3099) != 0;
                }

                if (removed || resolved)
                {
                    return;
                }

                // This is the last tier, and if it decides nothing, the group is kept whole.
                if (HasStatus(group[EmbeddedData.ReadInt32(3103)]))
                {
                    if (HasStatus(group[EmbeddedData.ReadInt32(3107)]))
                    {
                        resolved = EmbeddedData.ReadInt32(3111) != 0;
                    }
                    else
                    {
                        toRemove.Add(group[EmbeddedData.ReadInt32(3115)]);
                        removed = EmbeddedData.ReadInt32(3119) != 0;
                    }
                }
                else if (HasStatus(group[EmbeddedData.ReadInt32(3123)]))
                {
                    toRemove.Add(group[EmbeddedData.ReadInt32(3127)]);
                    removed = EmbeddedData.ReadInt32(3131) != 0;
                }

                return;
            }
        }

        /// <summary>
        /// Fills in, cleans and numbers the display names of supplies in three passes over the same
        /// array, then trims field values. All passes follow the array order, so the counters in
        /// the third pass follow the reported supply order. Any exception stops the remaining
        /// passes and is logged, and supplies already rewritten keep their changes.
        /// </summary>
        public void FormatEntries(PrinterAuditData auditData)
        {
            PrinterAuditData[] subGroups;
            if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(3135), out subGroups))
            {
                try
                {
                    foreach (PrinterAuditData supply in subGroups)
                    {
                        // Only supplies without a name get one built here; existing names are
                        // kept.
                        if (supply[(AuditField)EmbeddedData.ReadInt32(3143)] == null)
                        {
                            var name = "";
                            if (supply[(AuditField)EmbeddedData.ReadInt32(3147)] != null)
                            {
                                // Enum.IsDefined accepts the boxed value only when it is the
                                // enum's underlying type, a name string or the enum itself; any
                                // other type throws into the catch below. An undefined value
                                // leaves the name empty.
                                if (Enum.IsDefined(typeof(ConsumableTypes), supply[(AuditField)EmbeddedData.ReadInt32(3151)]))
                                {
                                    name = ((ConsumableTypes)Enum.Parse(typeof(ConsumableTypes), ((object)supply[(AuditField)EmbeddedData.ReadInt32(3155)]).ToString())).ToString();
                                }
                            }

                            // When the prefix field is set, it is prepended with a decoded
                            // separator. The result is prefix + separator + type name, or prefix +
                            // separator alone when the type was not resolved.
                            if (supply[(AuditField)EmbeddedData.ReadInt32(3159)] != null)
                            {
                                name = ((object)supply[(AuditField)EmbeddedData.ReadInt32(3163)])?.ToString() + EncodedStrings.DecodeString(4503) + name;
                            }

                            supply[(AuditField)EmbeddedData.ReadInt32(3167)] = name;
                        }
                    }

                    // The second pass groups supplies by the text of their name field and leaves
                    // out supplies whose name is null.
                    var suppliesByName = new Dictionary<string, List<PrinterAuditData>>();
                    foreach (PrinterAuditData supply in subGroups)
                    {
                        if (supply[(AuditField)EmbeddedData.ReadInt32(3179)] != null)
                        {
                            if (!suppliesByName.ContainsKey(((object)supply[(AuditField)EmbeddedData.ReadInt32(3183)]).ToString()))
                            {
                                suppliesByName[((object)supply[(AuditField)EmbeddedData.ReadInt32(3187)]).ToString()] = new List<PrinterAuditData>();
                                suppliesByName[((object)supply[(AuditField)EmbeddedData.ReadInt32(3191)]).ToString()].Add(supply);
                            }
                            else
                            {
                                suppliesByName[((object)supply[(AuditField)EmbeddedData.ReadInt32(3195)]).ToString()].Add(supply);
                            }
                        }
                    }

                    foreach (string key in suppliesByName.Keys)
                    {
                        var group = suppliesByName[key];
                        if (group != null)
                        {
                            // Only names shared by more than an embedded number of supplies are
                            // rewritten; smaller groups keep their names.
                            if (group.Count > EmbeddedData.ReadInt32(3203))
                            {
                                foreach (PrinterAuditData supply in group)
                                {
                                    if (supply[(AuditField)EmbeddedData.ReadInt32(3207)] != null)
                                    {
                                        if (supply[(AuditField)EmbeddedData.ReadInt32(3211)] != null)
                                        {
                                            // The test is done in lower case. When one field's
                                            // text does not contain the other's, a field is
                                            // rebuilt from three parts: one field's text
                                            // lower-cased then title-cased, a decoded separator,
                                            // and another field's text. Title casing follows the
                                            // current culture, so the output can vary with the
                                            // machine's locale.
                                            if (!((object)supply[(AuditField)EmbeddedData.ReadInt32(3215)]).ToString().ToLower().Contains(((object)supply[(AuditField)EmbeddedData.ReadInt32(3219)]).ToString().ToLower()))
                                            {
                                                supply[(AuditField)EmbeddedData.ReadInt32(3223)] = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(((object)supply[(AuditField)EmbeddedData.ReadInt32(3227)]).ToString().ToLower()) + EncodedStrings.DecodeString(4503) + ((object)supply[(AuditField)EmbeddedData.ReadInt32(3231)]).ToString();
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // The third pass numbers repeated names. The first supply with a given key
                    // only seeds its counter with an embedded start value and keeps its text. Each
                    // later supply adds an embedded step and gets the counter appended after a
                    // decoded separator. With start S and step D, the three supplies sharing a key
                    // end up as the bare text, text+separator+(S+D) and text+separator+(S+2D).
                    var counts = new Dictionary<string, int>();
                    foreach (PrinterAuditData supply in subGroups)
                    {
                        if (supply[(AuditField)EmbeddedData.ReadInt32(3239)] != null)
                        {
                            if (!counts.ContainsKey(((object)supply[(AuditField)EmbeddedData.ReadInt32(3243)]).ToString()))
                            {
                                counts[((object)supply[(AuditField)EmbeddedData.ReadInt32(3247)]).ToString()] = EmbeddedData.ReadInt32(3251);
                            }
                            else
                            {
                                counts[((object)supply[(AuditField)EmbeddedData.ReadInt32(3255)]).ToString()] += EmbeddedData.ReadInt32(3259);
                                supply[(AuditField)EmbeddedData.ReadInt32(3263)] = ((object)supply[(AuditField)EmbeddedData.ReadInt32(3267)]).ToString() + EncodedStrings.DecodeString(4503) + counts[((object)supply[(AuditField)EmbeddedData.ReadInt32(3271)]).ToString()].ToString();
                            }
                        }
                    }

                    // Trimming runs inside this try, so a failure there is logged with the
                    // formatting errors.
                    TrimValues(subGroups);
                }
                catch (Exception ex)
                {
                    logger.Log((LogLevel)EmbeddedData.ReadInt32(3279), string.Format(EncodedStrings.DecodeString(10626), ex.StackTrace));
                }
            }
        }

        /// <summary>
        /// For each supply whose first checked field is set, rewrites five fields in sequence. One
        /// decoded substring is replaced with another, decoded substrings are removed and the text
        /// trimmed, a decoded regular expression is removed, and two more remove-and-trim steps
        /// follow. Each rewrite reads the field's current text, so when two lines touch the same
        /// field their order changes the result.
        /// </summary>
        public static void TrimValues(PrinterAuditData[] supplies)
        {
            foreach (PrinterAuditData supply in supplies)
            {
                if (supply[(AuditField)EmbeddedData.ReadInt32(3287)] != null)
                {
                    supply[(AuditField)EmbeddedData.ReadInt32(3291)] = ((object)supply[(AuditField)EmbeddedData.ReadInt32(3295)]).ToString().Replace(EncodedStrings.DecodeString(10711), EncodedStrings.DecodeString(10732));
                    supply[(AuditField)EmbeddedData.ReadInt32(3299)] = ((object)supply[(AuditField)EmbeddedData.ReadInt32(3303)]).ToString().Replace(EncodedStrings.DecodeString(10753), "").Replace(EncodedStrings.DecodeString(10780), "").Replace(EncodedStrings.DecodeString(10787), "").Trim();
                    supply[(AuditField)EmbeddedData.ReadInt32(3307)] = Regex.Replace(((object)supply[(AuditField)EmbeddedData.ReadInt32(3311)]).ToString(), EncodedStrings.DecodeString(10794), "");
                    supply[(AuditField)EmbeddedData.ReadInt32(3315)] = ((object)supply[(AuditField)EmbeddedData.ReadInt32(3319)]).ToString().Replace(EncodedStrings.DecodeString(10801), "").Replace(EncodedStrings.DecodeString(10810), "").Trim();
                    supply[(AuditField)EmbeddedData.ReadInt32(3323)] = ((object)supply[(AuditField)EmbeddedData.ReadInt32(3327)]).ToString().Replace(EncodedStrings.DecodeString(10819), "").Replace(EncodedStrings.DecodeString(10828), "").Trim();
                }
            }
        }

        /// <summary>
        /// Adjusts per-supply level fields from a second SNMP table, but only for devices that do
        /// not match the model-prefix helper and start with none of three decoded prefixes. When
        /// the check list has more entries than an embedded threshold, supplies are walked in order
        /// with a running index into both lists. Otherwise AdjustCartridgeStatus applies its
        /// description-based fallback, which also covers a null list after cancellation.
        /// </summary>
        private void GetCartridgeDetails(IOnsiteSnmp snmp, string community, PrinterAuditData auditData, List<int> supplyIndex, string description, CancellationToken cancelToken)
        {
            if (!PrinterAuditHelpers.MatchesModelPrefix(description, auditData))
            {
                if (!description.StartsWith(EncodedStrings.DecodeString(10837)))
                {
                    if (!description.StartsWith(EncodedStrings.DecodeString(10874)))
                    {
                        if (!description.StartsWith(EncodedStrings.DecodeString(10909)))
                        {
                            PrinterAuditData[] supplies;
                            if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(3335), out supplies))
                            {
                                try
                                {
                                    // The check list comes from GetSupplyChecks and may be padded
                                    // to the supply count for two description prefixes.
                                    var supplyChecks = GetSupplyChecks(snmp, community, supplies, description, cancelToken);
                                    if (supplyChecks != null && supplyChecks.Count > EmbeddedData.ReadInt32(3339))
                                    {
                                        int index = EmbeddedData.ReadInt32(3343);
                                        foreach (PrinterAuditData supply in supplies)
                                        {
                                            // The index is advanced before use. With start s and
                                            // step d, the k-th supply (counting from 1) reads
                                            // entry s + k·d.
                                            index += EmbeddedData.ReadInt32(3351);
                                            // Supplies past the end of the check list are skipped
                                            // without stopping the loop.
                                            if (supplyChecks.Count >= index + EmbeddedData.ReadInt32(3355))
                                            {
                                                // MapTonerLine may overwrite supplyChecks[index] in
                                                // place, so the status read below can be the mapped
                                                // value rather than the raw SNMP one.
                                                MapTonerLine(auditData, supplyChecks, index, supply);
                                                // The copy applies when three things hold: the first
                                                // list has an embedded code at this position, one
                                                // field is above a threshold, and another field is
                                                // unset or below a threshold. One field is then
                                                // copied into another and the remaining checks for
                                                // this supply are skipped. supplyIndex is read at
                                                // the same position as the check list, and the
                                                // length test guards that read.
                                                if (supplyIndex != null && supplyIndex.Count >= index + EmbeddedData.ReadInt32(3359) && supplyIndex[index] == EmbeddedData.ReadInt32(3363) && supply[(AuditField)EmbeddedData.ReadInt32(3367)] != null && (int)supply[(AuditField)EmbeddedData.ReadInt32(3371)] > EmbeddedData.ReadInt32(3375) && (supply[(AuditField)EmbeddedData.ReadInt32(3379)] == null || (int)supply[(AuditField)EmbeddedData.ReadInt32(3383)] < EmbeddedData.ReadInt32(3387)))
                                                {
                                                    supply[(AuditField)EmbeddedData.ReadInt32(3391)] = supply[(AuditField)EmbeddedData.ReadInt32(3395)];
                                                    continue;
                                                }

                                                // A supply lacking this field stops the whole walk
                                                // with break, so later supplies get no adjustment at
                                                // all.
                                                if (!supply.HasField((AuditField)EmbeddedData.ReadInt32(3399)) || supply[(AuditField)EmbeddedData.ReadInt32(3403)] == null)
                                                {
                                                    break;
                                                }

                                                int status = supplyChecks[index];
                                                // Only supplies outside the helper's category of
                                                // interest whose status equals an embedded code are
                                                // adjusted.
                                                if (!PrinterAuditHelpers.IsCategoryOfInterest(supply) && status == EmbeddedData.ReadInt32(3407))
                                                {
                                                    if (supply[(AuditField)EmbeddedData.ReadInt32(3411)] != null)
                                                    {
                                                        // In the direct case the field becomes an embedded
                                                        // constant minus its partner field: with constant C
                                                        // and partner value v, it stores C − v. The change
                                                        // is logged with two device fields and the supply.
                                                        supply[(AuditField)EmbeddedData.ReadInt32(3415)] = EmbeddedData.ReadInt32(3419) - (int)supply[(AuditField)EmbeddedData.ReadInt32(3423)];
                                                        logger.Log((LogLevel)EmbeddedData.ReadInt32(3427), EncodedStrings.DecodeString(10960) + auditData[(AuditField)EmbeddedData.ReadInt32(3443)] + EncodedStrings.DecodeString(11071) + auditData[(AuditField)EmbeddedData.ReadInt32(3455)] + EncodedStrings.DecodeString(11086) + supply[(AuditField)EmbeddedData.ReadInt32(3467)]);
                                                    }
                                                    else if (supply.HasField((AuditField)EmbeddedData.ReadInt32(3471)))
                                                    {
                                                        // The fallback applies when that partner value is
                                                        // null. Both source fields must exist, be set and
                                                        // pass embedded lower bounds, one strict and one
                                                        // inclusive. The field is then set to their
                                                        // difference a − b and the change is logged.
                                                        if (supply.HasField((AuditField)EmbeddedData.ReadInt32(3475)))
                                                        {
                                                            if (supply[(AuditField)EmbeddedData.ReadInt32(3479)] != null)
                                                            {
                                                                if (supply[(AuditField)EmbeddedData.ReadInt32(3483)] != null)
                                                                {
                                                                    if ((int)supply[(AuditField)EmbeddedData.ReadInt32(3487)] > EmbeddedData.ReadInt32(3491))
                                                                    {
                                                                        if ((int)supply[(AuditField)EmbeddedData.ReadInt32(3495)] >= EmbeddedData.ReadInt32(3499))
                                                                        {
                                                                            supply[(AuditField)EmbeddedData.ReadInt32(3503)] = (int)supply[(AuditField)EmbeddedData.ReadInt32(3507)] - (int)supply[(AuditField)EmbeddedData.ReadInt32(3511)];
                                                                            logger.Log((LogLevel)EmbeddedData.ReadInt32(3515), EncodedStrings.DecodeString(11121) + auditData[(AuditField)EmbeddedData.ReadInt32(3531)] + EncodedStrings.DecodeString(11071) + auditData[(AuditField)EmbeddedData.ReadInt32(3543)] + EncodedStrings.DecodeString(11086) + supply[(AuditField)EmbeddedData.ReadInt32(3555)]);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Reached when the check list is null or does not exceed
                                        // the threshold.
                                        AdjustCartridgeStatus(supplies, description);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    logger.Log((LogLevel)EmbeddedData.ReadInt32(3563), string.Format(EncodedStrings.DecodeString(11242), ex.StackTrace));
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A fallback applied only when the description starts with a decoded prefix. For each
        /// supply whose first field equals an embedded code, a second field is rewritten: one
        /// embedded value maps to another, and zero maps to a further embedded value. Other values
        /// and null are left alone. An exception stops the loop and is logged, and changes already
        /// made are kept.
        /// </summary>
        private void AdjustCartridgeStatus(PrinterAuditData[] supplies, string description)
        {
            if (description.StartsWith(EncodedStrings.DecodeString(11349)))
            {
                try
                {
                    foreach (PrinterAuditData supply in supplies)
                    {
                        if (supply[(AuditField)EmbeddedData.ReadInt32(3571)] != null)
                        {
                            // Both fields are unboxed as int when set, so they must hold ints.
                            if (EmbeddedData.ReadInt32(3575) == (int)supply[(AuditField)EmbeddedData.ReadInt32(3579)])
                            {
                                if (supply[(AuditField)EmbeddedData.ReadInt32(3583)] != null)
                                {
                                    if ((int)supply[(AuditField)EmbeddedData.ReadInt32(3587)] == EmbeddedData.ReadInt32(3591))
                                    {
                                        supply[(AuditField)EmbeddedData.ReadInt32(3595)] = EmbeddedData.ReadInt32(3599);
                                    }
                                    else if ((int)supply[(AuditField)EmbeddedData.ReadInt32(3603)] == 0)
                                    {
                                        supply[(AuditField)EmbeddedData.ReadInt32(3607)] = EmbeddedData.ReadInt32(3611);
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    logger.Log((LogLevel)EmbeddedData.ReadInt32(3619), string.Format(EncodedStrings.DecodeString(11384), ex.StackTrace));
                }
            }
        }

        /// <summary>
        /// Looks up a remapping for one check value in the static table. The key joins two device
        /// fields and one supply field with a decoded separator. The stored array holds, at
        /// embedded positions, the expected supply text, the expected raw value and the
        /// replacement. The entry is rewritten only when both expected texts match exactly and the
        /// replacement parses as an int; otherwise the list is unchanged.
        /// </summary>
        private static void MapTonerLine(PrinterAuditData auditData, List<int> supplyChecks, int index, PrinterAuditData supply)
        {
            var value = supplyChecks[index];
            // Both device fields and the supply field must be set, or no lookup is made.
            if (auditData[(AuditField)EmbeddedData.ReadInt32(3623)] != null && auditData[(AuditField)EmbeddedData.ReadInt32(3627)] != null)
            {
                if (supply[(AuditField)EmbeddedData.ReadInt32(3631)] != null)
                {
                    var table = tonerLineTable;
                    var key = auditData[(AuditField)EmbeddedData.ReadInt32(3643)] + EncodedStrings.DecodeString(4503) + auditData[(AuditField)EmbeddedData.ReadInt32(3655)] + EncodedStrings.DecodeString(4503) + supply[(AuditField)EmbeddedData.ReadInt32(3667)];
                    if (table.ContainsKey(key))
                    {
                        var lookupTable = tonerLineTable;
                        var lookupKey = auditData[(AuditField)EmbeddedData.ReadInt32(3679)] + EncodedStrings.DecodeString(4503) + auditData[(AuditField)EmbeddedData.ReadInt32(3691)] + EncodedStrings.DecodeString(4503) + supply[(AuditField)EmbeddedData.ReadInt32(3703)];
                        var parts = (string[])lookupTable[lookupKey];
                        // string.Equals here is ordinal and case-sensitive.
                        if (((object)supply[(AuditField)EmbeddedData.ReadInt32(3707)]).ToString().Equals(parts[EmbeddedData.ReadInt32(3711)]))
                        {
                            // The raw value is compared as its decimal text, so the table must
                            // store it in the form int.ToString produces.
                            if (value.ToString().Equals(parts[EmbeddedData.ReadInt32(3715)]))
                            {
                                var mapped = EmbeddedData.ReadInt32(3719);
                                // On a parse failure TryParse sets mapped to zero, but the list
                                // entry is not written.
                                if (int.TryParse(parts[EmbeddedData.ReadInt32(3723)], out mapped))
                                {
                                    supplyChecks[index] = mapped;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reads the check list through GetSupplyIndex. For the same two description prefixes used
        /// by ReadSupplyIndex, it then appends an embedded filler value until the list is as long
        /// as the supply array. A list already that long is returned unchanged, and a null from
        /// cancellation is returned unchanged when neither prefix matches.
        /// </summary>
        private List<int> GetSupplyChecks(IOnsiteSnmp snmp, string community, PrinterAuditData[] supplies, string description, CancellationToken cancelToken)
        {
            List<int> supplyChecks = GetSupplyIndex(snmp, community, cancelToken);
            if (description.StartsWith(EncodedStrings.DecodeString(11481)) || description.StartsWith(EncodedStrings.DecodeString(11516)))
            {
                for (int i = supplyChecks.Count; i < supplies.Length; i += EmbeddedData.ReadInt32(3731))
                {
                    supplyChecks.Add(EmbeddedData.ReadInt32(3727));
                }
            }

            return supplyChecks;
        }

        /// <summary>
        /// Walks an SNMP subtree with GetNext, starting at a decoded base OID and feeding each
        /// returned OID back in, and collects one int per row in the order the device returns them.
        /// Values that do not parse as int are stored as an embedded default, so positions stay
        /// aligned with the rows. Cancellation returns null and drops what was read. An exception
        /// ends the walk and the partial list is returned.
        /// </summary>
        private List<int> GetSupplyIndex(IOnsiteSnmp snmp, string community, CancellationToken cancelToken)
        {
            List<int> supplyIndex = new List<int>();
            var baseOid = EncodedStrings.DecodeString(11551);
            AuditExport.ScanValue varBind = null;
            string oid = baseOid;
            try
            {
                bool more;
                do
                {
                    if (cancelToken.IsCancellationRequested)
                    {
                        logger.Log((LogLevel)EmbeddedData.ReadInt32(3735), EncodedStrings.DecodeString(11602));
                        return null;
                    }

                    try
                    {
                        // The community string is prepended to the OID in the single argument that
                        // IOnsiteSnmp takes.
                        varBind = snmp.GetNext(community + oid);
                    }
                    catch
                    {
                        varBind = null;
                    }

                    // A failed or empty reply gets one retry with the timeout multiplied by an
                    // embedded factor. The finally block restores the original timeout so the
                    // longer wait does not carry into later calls on the same snmp object.
                    if (varBind == null || varBind.Value == null)
                    {
                        var originalTimeout = snmp.Timeout;
                        try
                        {
                            snmp.Timeout = snmp.Timeout * EmbeddedData.ReadInt32(3739);
                            varBind = snmp.GetNext(community + oid);
                        }
                        catch
                        {
                        }
                        finally
                        {
                            snmp.Timeout = originalTimeout;
                        }
                    }

                    // No reply even after the retry ends the walk with whatever was collected.
                    if (varBind == null)
                    {
                        break;
                    }

                    if (varBind.Value == null)
                    {
                        break;
                    }

                    // The walk stays in the table while the returned OID string contains the base
                    // OID as a substring. The first OID that does not is not recorded and ends the
                    // loop.
                    if (!varBind.ObjectIdentifier.ToString().Contains(baseOid))
                    {
                        break;
                    }

                    // Feeding the returned OID back into GetNext advances the walk one row per
                    // iteration.
                    oid = varBind.ObjectIdentifier.ToString();
                    int result;
                    if (int.TryParse(varBind.Value.ToString(), out result))
                    {
                        supplyIndex.Add(result);
                    }
                    else
                    {
                        supplyIndex.Add(EmbeddedData.ReadInt32(3743));
                    }

                    if (varBind.Value == null)
                    {
                        break;
                    }

                    more = varBind.ObjectIdentifier.ToString().Contains(baseOid);
                } while (more);
            }
            catch (Exception ex)
            {
                logger.Log((LogLevel)EmbeddedData.ReadInt32(3747), string.Format(EncodedStrings.DecodeString(11772), ex.StackTrace));
            }

            return supplyIndex;
        }

        /// <summary>
        /// The same walk as GetSupplyIndex over a different decoded base OID, done only when the
        /// record has a supply subgroup; without one the result is an empty list. TryReadDevice
        /// passes this list to GetCartridgeDetails and CartridgeWriter.
        /// </summary>
        private List<int> ReadSupplyIndex(IOnsiteSnmp snmp, string community, PrinterAuditData auditData, string description, CancellationToken cancelToken)
        {
            List<int> supplyIndex = new List<int>();
            PrinterAuditData[] supplies;
            if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(3751), out supplies))
            {
                var baseOid = EncodedStrings.DecodeString(11879);
                AuditExport.ScanValue varBind = null;
                var oid = baseOid;
                try
                {
                    bool more;
                    do
                    {
                        if (cancelToken.IsCancellationRequested)
                        {
                            logger.Log((LogLevel)EmbeddedData.ReadInt32(3755), EncodedStrings.DecodeString(11930));
                            return null;
                        }

                        try
                        {
                            varBind = snmp.GetNext(community + oid);
                        }
                        catch
                        {
                            varBind = null;
                        }

                        if (varBind == null || varBind.Value == null)
                        {
                            var originalTimeout = snmp.Timeout;
                            try
                            {
                                snmp.Timeout = snmp.Timeout * EmbeddedData.ReadInt32(3759);
                                varBind = snmp.GetNext(community + oid);
                            }
                            catch
                            {
                            }
                            finally
                            {
                                snmp.Timeout = originalTimeout;
                            }
                        }

                        if (varBind == null)
                        {
                            break;
                        }

                        if (varBind.Value == null)
                        {
                            break;
                        }

                        if (!varBind.ObjectIdentifier.ToString().Contains(baseOid))
                        {
                            break;
                        }

                        oid = varBind.ObjectIdentifier.ToString();
                        int result;
                        if (int.TryParse(varBind.Value.ToString(), out result))
                        {
                            supplyIndex.Add(result);
                        }
                        else
                        {
                            supplyIndex.Add(EmbeddedData.ReadInt32(3763));
                        }

                        if (varBind.Value == null)
                        {
                            break;
                        }

                        more = varBind.ObjectIdentifier.ToString().Contains(baseOid);
                    } while (more);
                }
                catch (Exception ex)
                {
                    logger.Log((LogLevel)EmbeddedData.ReadInt32(3767), string.Format(EncodedStrings.DecodeString(12080), ex.StackTrace));
                }

                // For the same two description prefixes, the list is padded with an embedded
                // filler value up to the supply count so later code can index it by supply
                // position. Padding only appends, so real readings keep their positions.
                if (description.StartsWith(EncodedStrings.DecodeString(11481)) || description.StartsWith(EncodedStrings.DecodeString(11516)))
                {
                    for (int i = supplyIndex.Count; i < supplies.Length; i += EmbeddedData.ReadInt32(3775))
                    {
                        supplyIndex.Add(EmbeddedData.ReadInt32(3771));
                    }
                }
            }

            return supplyIndex;
        }

        /// <summary>
        /// Probes indexed SNMP values one by one and reports whether any of them clears a chosen
        /// bit for a cartridge whose field equals an embedded code. Each index in an embedded range
        /// is substituted into a decoded OID template and read with Get, with one retry at a longer
        /// timeout. Every exception is swallowed, so a device that answers nothing yields the
        /// embedded starting result.
        /// </summary>
        public static bool ContainsFlag(IOnsiteSnmp snmp, string community, PrinterAuditData auditData, ILogger logger)
        {
            var found = EmbeddedData.ReadInt32(3779) != 0;
            var oidFormat = EncodedStrings.DecodeString(12167);
            AuditExport.ScanValue varBind = null;
            try
            {
                PrinterAuditData[] supplies = null;
                if (auditData.SubGroups.TryGetValue((AuditGroup)EmbeddedData.ReadInt32(3783), out supplies))
                {
                    // Both bounds and the step come from embedded data, and the upper bound is
                    // inclusive.
                    for (int i = EmbeddedData.ReadInt32(3787); i <= EmbeddedData.ReadInt32(3819); i += EmbeddedData.ReadInt32(3815))
                    {
                        string oid = string.Format(oidFormat, i);
                        try
                        {
                            varBind = snmp.Get(community + oid);
                        }
                        catch
                        {
                            varBind = null;
                        }

                        if (varBind == null || varBind.Value == null)
                        {
                            var originalTimeout = snmp.Timeout;
                            try
                            {
                                snmp.Timeout = snmp.Timeout * EmbeddedData.ReadInt32(3791);
                                varBind = snmp.Get(community + oid);
                            }
                            catch
                            {
                            }
                            finally
                            {
                                snmp.Timeout = originalTimeout;
                            }
                        }

                        if (varBind != null)
                        {
                            if (varBind.Value != null)
                            {
                                if (!string.IsNullOrEmpty(varBind.Value.ToString()))
                                {
                                    try
                                    {
                                        // The raw bytes are first rendered with
                                        // BitConverter.ToString, with its dash separators replaced
                                        // by a decoded string. When a community string is given,
                                        // the value's own text is used instead.
                                        var valueString = BitConverter.ToString(varBind.ValueByte).Replace(EncodedStrings.DecodeString(6), EncodedStrings.DecodeString(4503));
                                        if (!string.IsNullOrEmpty(community))
                                        {
                                            valueString = varBind.Value.ToString();
                                        }

                                        // The helper turns the text into bytes for a BitArray,
                                        // whose bit 0 is the lowest bit of the first byte. A parse
                                        // failure is swallowed by the inner catch and the next
                                        // index is tried.
                                        byte[] bytes = PrinterAuditHelpers.ParseUInt64Bytes(valueString, (NumberStyles)EmbeddedData.ReadInt32(3795));
                                        BitArray bits = new BitArray(bytes);
                                        // A cleared bit at the embedded position selects the
                                        // cartridge whose ordinal equals the OID index. The first
                                        // such cartridge whose field equals an embedded code sets
                                        // the result and ends the probe.
                                        if (!bits[EmbeddedData.ReadInt32(3799)])
                                        {
                                            PrinterAuditData supply = FindCartridgeByIndex(supplies, i);
                                            if (supply != null)
                                            {
                                                // The field is unboxed as int, so a null or non-int
                                                // value throws into the inner catch and the loop
                                                // moves on.
                                                if ((int)supply[(AuditField)EmbeddedData.ReadInt32(3803)] == EmbeddedData.ReadInt32(3807))
                                                {
                                                    found = EmbeddedData.ReadInt32(3811) != 0;
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            return found;
        }

        /// <summary>
        /// Returns the supply whose ordinal among category-of-interest supplies equals
        /// cartridgeIndex, or null if there is none. Other supplies are skipped without advancing
        /// the counter. The counter starts at an embedded value and advances by an embedded step
        /// before each comparison, so with start s and step d the k-th matching supply has ordinal
        /// s + k·d.
        /// </summary>
        private static PrinterAuditData FindCartridgeByIndex(PrinterAuditData[] supplies, int cartridgeIndex)
        {
            PrinterAuditData match = null;
            int index = EmbeddedData.ReadInt32(3827);
            foreach (PrinterAuditData supply in supplies)
            {
                if (PrinterAuditHelpers.IsCategoryOfInterest(supply))
                {
                    index += EmbeddedData.ReadInt32(3831);
                    if (cartridgeIndex == index)
                    {
                        match = supply;
                        break;
                    }
                }
            }

            return match;
        }
    }
}

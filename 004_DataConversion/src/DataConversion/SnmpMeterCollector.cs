/*
 * Reads meter counters over SNMP into a keyed cache, maps numeric OID indexes to MeterKey values,
 * and maps keys to dotted labels. Initialize walks a bulk SNMP result and takes the OID component
 * right after the fixed base OID as the index. It converts that index with
 * MeterKeyMapper.ParseMeterKey and stores each successfully read value under the resulting key.
 * Refresh empties the inherited cache, then asks it for a value, with a fallback built from the
 * copier color and mono entries. GetMeterKeyLabel works in the reverse direction, turning a key
 * into a label string, and the collector does not call it.
 */
namespace DataConversion {
    using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
    using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
    using System;
    
    
    /// <summary>
    /// Adds no state of its own; the cache, the indexer, GroupName and Snmp all come from
    /// MeterValueCache.
    /// </summary>
    internal class SnmpMeterCollector : MeterValueCache {
        
        /// <summary>
        /// Passes every argument straight to the base; community is "public" when the caller gives
        /// none.
        /// </summary>
        public SnmpMeterCollector(string groupName, bool isEnabled, IIxmebex4Snmp snmp, string community="public") : 
                base(groupName, isEnabled, snmp, community) {
        }

        public override void Refresh() {
            // Empties the inherited cache before anything is read, so values stored by Initialize
            // do not survive a Refresh.
            this.ValueCache.Clear();
            int totalKey = 7;
            // The key is the integer 7 cast to MeterKey, and the single fallback is what
            // MeterValue.Add gives for the CopierColor and CopierMono entries, read through the
            // indexer after the clear above.
            MeterValue[] fallbacks = new MeterValue[] {
                    MeterValue.Add(this[MeterKey.CopierColor], this[MeterKey.CopierMono])};
            MeterValue total = this.GetOrFallback(((MeterKey)(totalKey)), fallbacks);
        }
        
        public override void Initialize() {
            string baseOid = "1.3.6.1.4.1.1602.1.2.2.1.4";
            // Counts the components of the base OID, which is 12 here, so position 12 of a split
            // result OID is the first component after the base; for an OID ending in ".1.4.5" that
            // component is "5".
            int indexPosition = baseOid.Split(new char[] {
                        '.'}).Length;
            // The base OID is repeated here as a literal, so a change to baseOid must be made in
            // both places or indexPosition will point at the wrong component.
            MibResults results = this.Snmp.GetBulk("1.3.6.1.4.1.1602.1.2.2.1.4", "1.3.6.1.4.1.1602", true);
            // A null result set leaves the cache unchanged and returns without error.
            if ((results == null)) {
                return;
            }
            foreach (MibResult result in results) {
                // Null entries and any entry whose ValueState is not ReadSuccessful are skipped,
                // so failed reads never reach the cache.
                if (((result != null) 
                            && (result.ValueState == IXMEBEX.Fallback.PELRARIO.Common.ScanData.MibValueState.Enum.ReadSuccessful))) {
                    MeterValue value = new MeterValue(result);
                    string oid = result.OidString;
                    char[] separators = new char[] {
                            '.'};
                    // Assumes each returned OID has a component past the base; an OID with 12 or
                    // fewer components makes this index throw IndexOutOfRangeException.
                    string index = oid.Split(separators)[indexPosition];
                    // GroupName only gates the parse, so an index of "3" becomes ColorImpressions.
                    MeterKey key = MeterKeyMapper.ParseMeterKey(this.GroupName, index);
                    // Indexes that map to no key are dropped, and a later result with the same key
                    // is assigned after the earlier one.
                    if ((key != MeterKey.Unknown)) {
                        this[key] = value;
                    }
                }
            }
        }
    }
    
    internal class MeterKeyMapper {
        /// <summary>
        /// Turns a key into its dotted label; any key without a case, such as CopierMonoDuplex or
        /// Unknown, gets an empty string.
        /// </summary>
        public static string GetMeterKeyLabel(MeterKey key) {
            switch (key) {
                case MeterKey.TotalImpressions:
                    return "Counters.ImpressionCount";
                case MeterKey.ColorMeterCount:
                    return "Counters.ColorMeterCount";
                case MeterKey.ColorImpressions:
                    return "Color.ImpressionCount";
                case MeterKey.CopierColorFull:
                    return "Color.FullCount";
                case MeterKey.CopierColorOne:
                    return "ColorSingle.Count";
                case MeterKey.CopierColorTwo:
                    return "ColorDouble.Count";
                case MeterKey.CopierMono:
                    return "Mono.Count";
                case MeterKey.CopierMonoSimplex:
                    return "MonoSingle.Count";
                case MeterKey.TotalImpressionsFeeder:
                    return "Feeder.TotalCount";
                case MeterKey.TotalImpressionsDuplex:
                    return "Counters.DuplexCount";
                case MeterKey.TotalImpressionsDuplexColor:
                    return "Color.DuplexCount";
                case MeterKey.TotalImpressionsDuplexMono:
                    return "Mono.DuplexCount";
                case MeterKey.FeederImpressionsDuplex:
                    return "Feeder.DuplexCount";
                case MeterKey.FeederImpressionsDuplexColor:
                    return "Feeder.CountFull";
                case MeterKey.FeederImpressionsDuplexMono:
                    return "Feeder.CountSingle";
            }
            return "";
        }
        
        /// <summary>
        /// Maps a numeric OID index to a key. Both 0 and 1 give TotalImpressions, and 2 through 16
        /// give one key each, in order. Any other number, a non-numeric index, or a groupName that
        /// InputValidator.ContainsSuspiciousText flags gives Unknown.
        /// </summary>
        public static MeterKey ParseMeterKey(string groupName, string index) {
            int value;
            if (((!InputValidator.ContainsSuspiciousText(groupName) 
                        && int.TryParse(index, out value)))) {
                if ((value != 0)) {
                    if ((value == 1)) {
                        return MeterKey.TotalImpressions;
                    }
                    else {
                        if ((value == 2)) {
                            return MeterKey.ColorMeterCount;
                        }
                        else {
                            if ((value == 3)) {
                                return MeterKey.ColorImpressions;
                            }
                            else {
                                if ((value == 4)) {
                                    return MeterKey.CopierColorFull;
                                }
                                else {
                                    if ((value == 5)) {
                                        return MeterKey.CopierColorOne;
                                    }
                                    else {
                                        if ((value == 6)) {
                                            return MeterKey.CopierColorTwo;
                                        }
                                        else {
                                            if ((value == 7)) {
                                                return MeterKey.CopierMono;
                                            }
                                            else {
                                                if ((value == 8)) {
                                                    return MeterKey.CopierMonoSimplex;
                                                }
                                                else {
                                                    if ((value == 9)) {
                                                        return MeterKey.CopierMonoDuplex;
                                                    }
                                                    else {
                                                        if ((value == 10)) {
                                                            return MeterKey.TotalImpressionsFeeder;
                                                        }
                                                        else {
                                                            if ((value == 11)) {
                                                                return MeterKey.TotalImpressionsDuplex;
                                                            }
                                                            else {
                                                                if ((value == 12)) {
                                                                    return MeterKey.TotalImpressionsDuplexColor;
                                                                }
                                                                else {
                                                                    if ((value == 13)) {
                                                                        return MeterKey.TotalImpressionsDuplexMono;
                                                                    }
                                                                    else {
                                                                        if ((value == 14)) {
                                                                            return MeterKey.FeederImpressionsDuplex;
                                                                        }
                                                                        else {
                                                                            if ((value == 15)) {
                                                                                return MeterKey.FeederImpressionsDuplexColor;
                                                                            }
                                                                            else {
                                                                                // Values above 16, such as 17, leave the chain
                                                                                // without a return and reach Unknown below.
                                                                                if ((value == 16)) {
                                                                                    return MeterKey.FeederImpressionsDuplexMono;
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
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                else {
                    // A zero index is treated the same as 1.
                    return MeterKey.TotalImpressions;
                }
            }
            return MeterKey.Unknown;
        }
    }
}

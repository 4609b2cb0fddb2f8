/*
 * Reads device meter values through the MeterValueCache base and formats the ones read
 * successfully. Initialize registers meter keys, each with one or two candidate identifier
 * strings, and IsEnabled decides which set of keys is registered. Refresh only empties the cached
 * values. ToString walks the cached entries and joins those with a positive value and a zero state
 * into bracketed label:value pairs, taking the label text from MeterKeyLabels.
 */
using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;

namespace DataConversion
{
    internal class MeterKeyLabels
    {
        public MeterKeyLabels() { }

        /// <summary>
        /// Gives a label for each of fourteen toner and unit keys; any other key falls to the
        /// default and gets an empty string, so ToString shows such an entry as "[:value]".
        /// </summary>
        internal static string LabelFor(MeterKey key)
        {
            switch (key)
            {
                case MeterKey.TonerCyan:
                    return "2Cians4kwl";
                case MeterKey.TonerMagenta:
                    return "2MaaaaZYpf";
                case MeterKey.TonerYellow:
                    return "2YelllwrlU";
                case MeterKey.TonerBlack:
                    return "2BIacka9SWJ";
                case MeterKey.WasteToner:
                    return "2WaasEQaUoT";
                case MeterKey.FuserUnit:
                    return "2FuseLO8KFOf";
                case MeterKey.TonerCollectionBottle:
                    return "2ToonbBz4yvv";
                case MeterKey.UsedTransferBlet:
                    return "2UseCOdT4QNg";
                case MeterKey.RemainingTransferBlet:
                    return "2ReamyhPcIT";
                case MeterKey.PcuUnitCleanBlade:
                    return "2PcuefzEV63";
                case MeterKey.PcuUnitDrum:
                    return "2PcuRED5Iu3m";
                case MeterKey.DevUnit:
                    return "2Devebq2hGnY";
                case MeterKey.IbTransferResistence:
                    return "2IbTwitGxcj";
                case MeterKey.IbTransferSurface:
                    return "2IbToantPI8";
                default:
                    return "";
            }
        }
    }

    /// <summary>
    /// 폴백용 데이터 컬렉션클래스
    /// </summary>
    internal class SnmpMeterScanner : MeterValueCache
    {
        /// <summary>
        /// All arguments go straight to the base class, and community defaults to "public", the
        /// usual SNMP read community.
        /// </summary>
        public SnmpMeterScanner(string address, bool enabled, IIxmebex4Snmp snmp, string community = "public") : base(address, enabled, snmp, community) { }

        /// <summary>
        /// <see cref="MeterValueCache.Refresh"/>
        /// </summary>
        public override void Refresh()
        {
            // Only the cached values are emptied; the key registrations made in Initialize are not
            // repeated here.
            ValueCache.Clear();
        }

        /// <summary>
        /// <see cref="MeterValueCache.Initialize"/>
        /// </summary>
        public override void Initialize()
        {
            RegisterMeterOids();

        }

        /// <summary>
        /// Each call passes a meter key together with an ordered array of candidate identifiers.
        /// </summary>
        private void RegisterMeterOids()
        {
            if (IsEnabled)
            {
                LoadFirstPresent(MeterKey.Color, new[] { "21olorP5FQ", "21olorLUgzF" });
                //color x,y 
                LoadFirstPresent(MeterKey.ColorX, new[] { "2ColorRBeO4", "2ColorTzt3i" });
                LoadFirstPresent(MeterKey.ColorY, new[] { "2ColorPelAO", "2ColorNsOoW" });
                //super color
                LoadFirstPresent(MeterKey.IhsSuper_Color, new[] { "2ColorcXOhe", "2ColorKb1Inf" });

                LoadFirstPresent(MeterKey.Cp_Charge_Primary, new[] { "2ApirBVrsgF" });

                LoadFirstPresent(MeterKey.Cp_Charge, new[] { "2Cp_0gxEh1Qv" });

                LoadFirstPresent(MeterKey.Tr, new[] { "2Ds1ICYD68t" });

                LoadFirstPresent(MeterKey.Tr1, new[] { "2Cp_fRDkhpou" });

                LoadFirstPresent(MeterKey.Mono, new[] { "2MonoWY8rAw", "2MonoD8oeAv" });

                LoadFirstPresent(MeterKey.HvpsPower, new[] { "2HvpsHYE0Bq2", "2HvpsringFlahU" });

                LoadFirstPresent(MeterKey.ApsrPower, new[] { "2ApsrhXh9uhf", "2HvpsnlEkiz9" });

                LoadFirstPresent(MeterKey.Im_HtSec_Top, new[] { "2IntstHEQwFm", "2Im_T2DRNbPD" });
            }
            else
            {
                // The branch for a scanner that is not enabled reuses identifier strings from the
                // enabled branch under different keys; for example, the first Color identifier is
                // registered here as Mono.
                LoadFirstPresent(MeterKey.Mono, new[] { "21olorP5FQ", "2ColorTzt3i" });

                LoadFirstPresent(MeterKey.HvpsPowerMax, new[] { "2ApirBVrsgF" });

                LoadFirstPresent(MeterKey.Im_HreSec_Top, new[] { "2MonoWY8rAw", "2HvpsringFlahU" });
            }

            // These last registrations run whether or not IsEnabled is set.
            LoadFirstPresent(MeterKey.InPrinting, new[] { "2InRINTi2Ad", "2InRINT4BZYX" });

            LoadFirstPresent(MeterKey.SharedPwm, new[] { "2SharedsBoutW", "2PositivewZSqC" });

            LoadFirstPresent(MeterKey.HvpsPowerRing, new[] { "" });
        }

        /// <summary>
        /// 정상적으로 계수기가 수집 되었는지 체크
        /// </summary>
        public override string ToString()
        {
            // When no entry qualifies, the result stays an empty string.
            var okData = string.Empty;

            foreach (var item in this)
            {
                var value = item.Value;

                // Null entries are skipped before their fields are read.
                if (value == null) continue;
                // An entry with Value 5 and ValueState 0 adds "[label:5]"; Value 0, or any nonzero
                // ValueState, adds nothing.
                if (value.Value > 0 && value.ValueState == 0)
                    okData += "[" + MeterKeyLabels.LabelFor(item.Key) + ":" + value.Value + "]";
            }

            return okData;
        }
    }
}

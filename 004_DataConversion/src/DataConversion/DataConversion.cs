using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;

namespace DataConversion
{
    internal class MeterKeyLabels
    {
        public MeterKeyLabels() { }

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
        public SnmpMeterScanner(string address, bool enabled, IIxmebex4Snmp snmp, string community = "public") : base(address, enabled, snmp, community) { }

        /// <summary>
        /// <see cref="MeterValueCache.Refresh"/>
        /// </summary>
        public override void Refresh()
        {
            ValueCache.Clear();
        }

        /// <summary>
        /// <see cref="MeterValueCache.Initialize"/>
        /// </summary>
        public override void Initialize()
        {
            RegisterMeterOids();

        }

        private void RegisterMeterOids()
        {
            if (IsEnabled)
            {
                var w4Color = ( int )MeterKey.Color;
                var cleanOid = new[] { "21olorP5FQ", "21olorLUgzF" };
                LoadFirstPresent(( MeterKey )w4Color, cleanOid);
                //color x,y 
                var w5ColorX = ( int )MeterKey.ColorX;
                var cleanOid2 = new[] { "2ColorRBeO4", "2ColorTzt3i" };
                LoadFirstPresent(( MeterKey )w5ColorX, cleanOid2);
                var w5ColorY = ( int )MeterKey.ColorY;
                var cleanOid3 = new[] { "2ColorPelAO", "2ColorNsOoW" };
                LoadFirstPresent(( MeterKey )w5ColorY, cleanOid3);
                //super color
                var ihsSuperColor = ( int )MeterKey.IhsSuper_Color;
                var cleanOid4 = new[] { "2ColorcXOhe", "2ColorKb1Inf" };
                LoadFirstPresent(( MeterKey )ihsSuperColor, cleanOid4);

                var cpChargePrimary = ( int )MeterKey.Cp_Charge_Primary;
                var cleanOid5 = new[] { "2ApirBVrsgF" };
                LoadFirstPresent(( MeterKey )cpChargePrimary, cleanOid5);

                var cpCharge = ( int )MeterKey.Cp_Charge;
                var cleanOid6 = new[] { "2Cp_0gxEh1Qv" };
                LoadFirstPresent(( MeterKey )cpCharge, cleanOid6);

                var tr = ( int )MeterKey.Tr;
                var cleanOid7 = new[] { "2Ds1ICYD68t" };
                LoadFirstPresent(( MeterKey )tr, cleanOid7);

                var tr1 = ( int )MeterKey.Tr1;
                var cleanOid8 = new[] { "2Cp_fRDkhpou" };
                LoadFirstPresent(( MeterKey )tr1, cleanOid8);

                var mono = ( int )MeterKey.Mono;
                var cleanOid9 = new[] { "2MonoWY8rAw", "2MonoD8oeAv" };
                LoadFirstPresent(( MeterKey )mono, cleanOid9);

                var hvpsPower = ( int )MeterKey.HvpsPower;
                var cleanOid10 = new[] { "2HvpsHYE0Bq2", "2HvpsringFlahU" };
                LoadFirstPresent(( MeterKey )hvpsPower, cleanOid10);

                var apsrPower = ( int )MeterKey.ApsrPower;
                var cleanOid11 = new[] { "2ApsrhXh9uhf", "2HvpsnlEkiz9" };
                LoadFirstPresent(( MeterKey )apsrPower, cleanOid11);

                var imHtSecTop = ( int )MeterKey.Im_HtSec_Top;
                var cleanOid12 = new[] { "2IntstHEQwFm", "2Im_T2DRNbPD" };
                LoadFirstPresent(( MeterKey )imHtSecTop, cleanOid12);
            }
            else
            {
                var mono = ( int )MeterKey.Mono;
                var cleanOid = new[] { "21olorP5FQ", "2ColorTzt3i" };
                LoadFirstPresent(( MeterKey )mono, cleanOid);

                var hvpsPowerMax = ( int )MeterKey.HvpsPowerMax;
                var cleanOid2 = new[] { "2ApirBVrsgF" };
                LoadFirstPresent(( MeterKey )hvpsPowerMax, cleanOid2);

                var imHreSecTop = ( int )MeterKey.Im_HreSec_Top;
                var cleanOid3 = new[] { "2MonoWY8rAw", "2HvpsringFlahU" };
                LoadFirstPresent(( MeterKey )imHreSecTop, cleanOid3);
            }

            var inPrinting = ( int )MeterKey.InPrinting;
            var cleanOid13 = new[] { "2InRINTi2Ad", "2InRINT4BZYX" };
            LoadFirstPresent(( MeterKey )inPrinting, cleanOid13);

            var sharedPwm = ( int )MeterKey.SharedPwm;
            var cleanOid14 = new[] { "2SharedsBoutW", "2PositivewZSqC" };
            LoadFirstPresent(( MeterKey )sharedPwm, cleanOid14);

            var hvpsPowerRing = ( int )MeterKey.HvpsPowerRing;
            var cleanOid15 = new[] { "" };
            LoadFirstPresent(( MeterKey )hvpsPowerRing, cleanOid15);
        }

        /// <summary>
        /// 정상적으로 계수기가 수집 되었는지 체크
        /// </summary>
        public override string ToString()
        {
            var okData = string.Empty;

            foreach (var item in this)
            {
                var value = item.Value;

                if (value == null) continue;
                if (value.Value > 0 && value.ValueState == 0)
                    okData += "[" + MeterKeyLabels.LabelFor(item.Key) + ":" + value.Value + "]";
            }

            return okData;
        }
    }
}

/*
 * Converts in both directions between values of the ScanData MeterKey enumeration and meter name
 * text, using two static methods that share no state. ToMeterName picks a StringTable id in a
 * switch and returns that entry, or String.Empty for any key it has no case for. ParseMeterKey
 * normalizes the incoming text and compares it against a chain of StringTable entries. It returns
 * the key built from the EmbeddedDataReader.ReadInt32 result paired with the first equal entry, or
 * a default key read the same way when nothing is equal. Neither method depends on the other being
 * called first.
 */
namespace DataConversion {
    /// <summary>
    /// Holds no fields. All work is done by the static methods, so no instance is needed to use
    /// them.
    /// </summary>
    internal class MeterKeyConverter {
        /// <summary>
        /// Empty constructor; it sets up nothing that either static method reads.
        /// </summary>
        public MeterKeyConverter() {
        }
        /// <summary>
        /// Returns the display name for meterKey. The switch chooses one StringTable id per enum
        /// member, and only the matching case calls GetString. A key with a case costs exactly one
        /// lookup, and any other key costs none.
        /// </summary>
        public static string ToMeterName(IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey meterKey) {
            // Starts as String.Empty so that a key without a case falls through the switch and
            // returns empty text rather than null. This includes an integer cast to MeterKey that
            // matches no member. Callers can test for empty text to detect an unmapped key.
            string name = System.String.Empty;
            // Every case assigns and then breaks, and there is no default branch. A MeterKey
            // member added without a matching case here therefore yields empty text.
            switch (meterKey) {
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.CopierColor:
                // The integer passed to GetString selects the table entry that is shown. The ids
                // used in this switch are not the ones ParseMeterKey compares against, so changing
                // a displayed name here does not change what ParseMeterKey accepts.
                name = StringTable.GetString(1886);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.CopierColorFull:
                name = StringTable.GetString(1921);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.CopierColorOne:
                name = StringTable.GetString(1964);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.CopierColorTwo:
                name = StringTable.GetString(2005);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.CopierMono:
                name = StringTable.GetString(2046);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.CopierTotal:
                name = StringTable.GetString(2079);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.DocumentFeeder:
                name = StringTable.GetString(2114);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.DocumentFiling:
                name = StringTable.GetString(2157);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.DocumentFilingFullColor:
                name = StringTable.GetString(2212);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.DocumentFilingMono:
                name = StringTable.GetString(2287);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.DocumentFilingTwoColor:
                name = StringTable.GetString(2352);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.FaxMono:
                name = StringTable.GetString(2425);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.FaxReceive:
                name = StringTable.GetString(2452);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.FaxSend:
                name = StringTable.GetString(2485);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.FaxTotal:
                name = StringTable.GetString(2512);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.Fold:
                name = StringTable.GetString(2541);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.IFaxReceive:
                name = StringTable.GetString(2562);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.IFaxSend:
                name = StringTable.GetString(2597);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.IScan:
                name = StringTable.GetString(2626);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.LetterDuplex:
                name = StringTable.GetString(2649);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.Lifecount:
                name = StringTable.GetString(2684);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.LifecountColor:
                name = StringTable.GetString(2715);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.LifecountColorFull:
                name = StringTable.GetString(2756);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.LifecountColorOne:
                name = StringTable.GetString(2807);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.LifecountColorTwo:
                name = StringTable.GetString(2862);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.LifecountMono:
                name = StringTable.GetString(2911);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.OtherColor:
                name = StringTable.GetString(2950);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.OtherMono:
                name = StringTable.GetString(2995);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.PrintColor:
                name = StringTable.GetString(3038);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.PrintMono:
                name = StringTable.GetString(3071);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.PrintTotal:
                name = StringTable.GetString(3102);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.Punch:
                name = StringTable.GetString(3135);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.SaddleStitch:
                name = StringTable.GetString(3158);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanEmail:
                name = StringTable.GetString(3197);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanEmailFullColor:
                name = StringTable.GetString(3230);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanEmailMono:
                name = StringTable.GetString(3283);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanEmailTwoColor:
                name = StringTable.GetString(3326);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanHdd:
                name = StringTable.GetString(3385);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanHddFullColor:
                name = StringTable.GetString(3414);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanHddMono:
                name = StringTable.GetString(3463);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanHddTwoColor:
                name = StringTable.GetString(3502);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanPrintColor:
                name = StringTable.GetString(3549);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanPrintMono:
                name = StringTable.GetString(3590);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanSendFullColor:
                name = StringTable.GetString(3621);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanSendMono:
                name = StringTable.GetString(3672);
                break;
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.ScanTotal:
                name = StringTable.GetString(3713);
                break;
                // Last case in the switch. Any key not listed above keeps the empty initial value.
                case IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey.Stapler:
                name = StringTable.GetString(3734);
                break;
            }
            // Returns the looked-up name, or String.Empty when no case matched.
            return name;
        }

        /// <summary>
        /// Turns free text into a MeterKey by normalizing it and testing it against the names in a
        /// fixed order. The first equal comparison wins, and later branches are never evaluated. A
        /// null meterName throws NullReferenceException at the Replace call, before any comparison
        /// runs.
        /// </summary>
        public static IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey ParseMeterKey(string meterName) {
            // Normalization runs in a fixed order. First, every occurrence of the first
            // StringTable entry is replaced with the second. Then leading and trailing white space
            // is trimmed, and finally the text is upper-cased using the current culture. The
            // comparisons below use ordinal, case-sensitive string equality, so a comparison
            // string can only match if it is already in this normalized form. Reassigning the
            // parameter does not affect the caller's string, because .NET strings are immutable.
            meterName = meterName.Replace(StringTable.GetString(3761), StringTable.GetString(3764)).Trim().ToUpper();
            // Default result, kept when no branch matches, for example for empty input or text
            // equal to none of the comparison strings. Casting an int to an enum never fails in
            // C#, so whatever ReadInt32 returns becomes the key, even if it equals no declared
            // member. A successful match therefore makes two ReadInt32 calls, while a miss makes
            // only this one.
            IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(316);
            // Each branch pairs one comparison string with one ReadInt32 argument. Changing a
            // mapping means editing both, and the ReadInt32 argument is unrelated to the
            // StringTable id beside it.
            if (meterName == StringTable.GetString(3767)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(504);
            } else if (meterName == StringTable.GetString(3818)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(516);
            } else if (meterName == StringTable.GetString(3869)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(524);
            } else if (meterName == StringTable.GetString(3920)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(552);
            } else if (meterName == StringTable.GetString(3971)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(608);
            } else if (meterName == StringTable.GetString(4022)) {
                // The argument 508 is read again by a later branch, so two different names produce
                // the same key. The same holds for 512, 516, 528, 540, 544, 548, 556, 568, 572,
                // 596, 600 and 608, each of which appears in two branches.
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(508);
            } else if (meterName == StringTable.GetString(4067)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(512);
            } else if (meterName == StringTable.GetString(4112)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(528);
            } else if (meterName == StringTable.GetString(4157)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(540);
            } else if (meterName == StringTable.GetString(4202)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(556);
            } else if (meterName == StringTable.GetString(4247)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(508);
            } else if (meterName == StringTable.GetString(4294)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(528);
            } else if (meterName == StringTable.GetString(4341)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(548);
            } else if (meterName == StringTable.GetString(4388)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(556);
            } else if (meterName == StringTable.GetString(4435)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(512);
            } else if (meterName == StringTable.GetString(4478)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(540);
            } else if (meterName == StringTable.GetString(4521)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(544);
            } else if (meterName == StringTable.GetString(4564)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(516);
            } else if (meterName == StringTable.GetString(4613)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(536);
            } else if (meterName == StringTable.GetString(4662)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(548);
            } else if (meterName == StringTable.GetString(4711)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(560);
            } else if (meterName == StringTable.GetString(4760)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(608);
            } else if (meterName == StringTable.GetString(4809)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(520);
            } else if (meterName == StringTable.GetString(4822)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(532);
            } else if (meterName == StringTable.GetString(4835)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(576);
            } else if (meterName == StringTable.GetString(4848)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(544);
            } else if (meterName == StringTable.GetString(4889)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(564);
            } else if (meterName == StringTable.GetString(4972)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(568);
            } else if (meterName == StringTable.GetString(5049)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(572);
            } else if (meterName == StringTable.GetString(5126)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(568);
            } else if (meterName == StringTable.GetString(5205)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(572);
            } else if (meterName == StringTable.GetString(5280)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(580);
            } else if (meterName == StringTable.GetString(5311)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(584);
            } else if (meterName == StringTable.GetString(5348)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(588);
            } else if (meterName == StringTable.GetString(5371)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(616);
            } else if (meterName == StringTable.GetString(5394)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(592);
            } else if (meterName == StringTable.GetString(5457)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(596);
            } else if (meterName == StringTable.GetString(5514)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(600);
            } else if (meterName == StringTable.GetString(5571)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(596);
            } else if (meterName == StringTable.GetString(5630)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(600);
            } else if (meterName == StringTable.GetString(5685)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(604);
            } else if (meterName == StringTable.GetString(5740)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(612);
            } else if (meterName == StringTable.GetString(5757)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(620);
            } else if (meterName == StringTable.GetString(5790)) {
                key = (IXMEBEX.Fallback.PELRARIO.Common.ScanData.MeterKey)EmbeddedDataReader.ReadInt32(624);
            }
            // Returns the matched key or the default. No exception or flag is produced for
            // unmatched text, so a caller that must tell a failed parse apart from a real match
            // has to compare the result with the default ReadInt32 value.
            return key;
        }
    }
}

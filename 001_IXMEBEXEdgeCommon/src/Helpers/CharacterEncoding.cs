/*
 * Turns raw SNMP OCTET STRING values into text according to a chosen OctetStringEncoding, and
 * resolves the .NET Encoding used for the Localized option. EncodeOctetString parses the raw value
 * into OctetStringData and dispatches on the option. The Localized path goes through
 * GetLocalEncoding, where overrides keyed by web name, or a "*" wildcard, can replace the
 * configured encoding via GetValidEncoding. GetEncoding separately maps IANA character-set MIBenum
 * numbers to encodings. HpRomanEncoding supplies HP-Roman8 as a one-byte-per-character Encoding
 * driven by a fixed 256-entry byte-to-char table, and it is returned when that set is requested by
 * number 2004 or by its web name.
 */
using IXMEBEX.Edge.Common.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace IXMEBEX.Edge.Common.Helpers
{
    /// <summary>
    /// Provides helper methods to perform encoding on Edge values.
    /// </summary>
    public static class CharacterEncoding
    {
        /// <summary>
        /// OID sources rarely provide an indication of the encoding mechanism for OctetStrings.
        /// Initiatives like RFC 2856 introduce BER encoding for this octet strings so that
        /// Unicode or other encodings can be used. But strings returned by OIDs are not BER encoded.
        /// Implementations are left to implementer to determine what encoding is used using factors like
        /// vendor, device model, etc.
        /// </summary>
        public static string EncodeOctetString(object rawData, OctetStringEncoding osDataEncoding, LocalEncoding localCharacterEncoding)
        {
            // When OctetStringData.TryParse rejects rawData, the method returns null without
            // reading either encoding argument, so callers must be ready for a null result.
            if (!OctetStringData.TryParse(rawData, out var osData))
            {
                return null;
            }

            // Each branch returns directly. Null can also come back from the Decimal and
            // SinglePrecision branches when the value does not parse as a decimal. Options with no
            // case of their own, such as Utf8, fall to the default branch and use the
            // parameterless osData.ToString().
            switch (osDataEncoding)
            {
                case OctetStringEncoding.Ascii:
                    return osData.StripNonAscii().ToString();
                case OctetStringEncoding.AsciiEscaped:
                    return osData.EscapeNonAscii().ToString();
                case OctetStringEncoding.Decimal:
                    return GetDecimalAsString(osData);
                case OctetStringEncoding.Localized:
                    // Only this branch reads localCharacterEncoding, so a null value throws
                    // ArgumentException here while the other options ignore it. An unknown
                    // override web name also surfaces here, as an ArgumentException from
                    // GetValidEncoding.
                    return osData.ToString(GetLocalEncoding(localCharacterEncoding));
                case OctetStringEncoding.SinglePrecision:
                    // The parsed value goes through GetDecimalAsString, so it is printed with the
                    // invariant culture just like the Decimal case.
                    if (!osData.TryParseSinglePrecision(out decimal val))
                    {
                        return null;
                    }

                    return GetDecimalAsString(val);
                case OctetStringEncoding.Hex:
                    // Only the "." separator is chosen here; the byte formatting itself is done by
                    // OctetStringData.ToHexString.
                    return osData.ToHexString(".");
                default:
                    return osData.ToString();
            }
        }

        /// <summary>
        /// Formats rawValue as invariant-culture text, re-parses it as a decimal accepting any
        /// number style (thousands separators, exponent, parentheses, surrounding whitespace) and
        /// prints it back in invariant form. For example, "1,234.50" parses to 1234.50 and returns
        /// "1234.50", keeping the trailing zero because decimal keeps its scale. A null rawValue
        /// formats to an empty string, which fails to parse, so the result is null.
        /// </summary>
        internal static string GetDecimalAsString(object rawValue)
        {
            if (!decimal.TryParse(
                string.Format(CultureInfo.InvariantCulture, "{0}", rawValue),
                NumberStyles.Any,
                CultureInfo.InvariantCulture,
                out decimal dec))
            {
                return null;
            }

            return dec.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Read once when the class initializes. GetValidEncoding compares override names against
        /// it, so a request for this web name gets the custom HpRomanEncoding instead of a search
        /// of Encoding.GetEncodings().
        /// </summary>
        private static readonly string _hpRoman8WebName = new HpRomanEncoding().WebName;

        /// <summary>
        /// Maps an IANA character-set MIBenum number to an Encoding. Numbers with no case, such as
        /// 7, fall back to UTF-8 instead of throwing. Names outside the runtime's built-in
        /// encodings resolve only if a code-page encoding provider has been registered; otherwise
        /// Encoding.GetEncoding throws ArgumentException.
        /// </summary>
        public static Encoding GetEncoding(int mibEnum)
        {
            switch (mibEnum)
            {
                case 3:  // ASCII

                    return Encoding.GetEncoding("US-ASCII");

                case 4:  // ISO-8859-1 West European

                    return Encoding.GetEncoding("ISO-8859-1");

                case 5:  // ISO-8859-2 Central European

                    return Encoding.GetEncoding("ISO-8859-2");

                case 6:  // ISO-8859-3 Latin 3

                    return Encoding.GetEncoding("ISO-8859-3");

                case 8:  // ISO-8859-5 Latin/Cyrillic

                    return Encoding.GetEncoding("ISO-8859-5");

                case 9:  // ISO-8859-6 Latin/Arabic

                    return Encoding.GetEncoding("ISO-8859-6");

                case 10: // ISO-8859-7 Latin/Greek

                    return Encoding.GetEncoding("ISO-8859-7");

                case 11: // ISO-8859-8 Latin/Hebrew

                    return Encoding.GetEncoding("ISO-8859-8");

                case 12: // ISO-8859-9 Latin 5

                    return Encoding.GetEncoding("ISO-8859-9");

                case 15: // Shift_JIS

                    return Encoding.GetEncoding("Shift_JIS");

                case 17: // Shift_JIS

                    return Encoding.GetEncoding("Shift_JIS");

                case 18: // EUC-JP

                    return Encoding.GetEncoding("EUC-JP");

                case 36: // KS_C_5601-1987

                    return Encoding.GetEncoding("ks_c_5601-1987");

                case 38: // EUC-KR

                    return Encoding.GetEncoding("EUC-KR");

                case 106: // UTF-8

                    return Encoding.GetEncoding("UTF-8");

                case 109: // ISO-8859-13 Latin 7

                    return Encoding.GetEncoding("ISO-8859-13");

                case 111: // ISO-8859-15 Latin 9

                    return Encoding.GetEncoding("ISO-8859-15");

                case 114: // GB18030

                    return Encoding.GetEncoding("GB18030");

                // Built locally instead of looked up by name, and a new instance is returned on
                // each call.
                case 2004: // HP Roman 8
                           // Not currently available on .NET Core 3.0. May be available on .NET 5.

                    return new HpRomanEncoding();

                case 2009: // IBM 850

                    return Encoding.GetEncoding("IBM850");

                case 2025: // GB2312

                    return Encoding.GetEncoding("GB2312");

                case 2026: // Big5

                    return Encoding.GetEncoding("Big5");

                case 2084: // KOI8-R

                    return Encoding.GetEncoding("KOI8-R");

                case 2088: // KOI8-U

                    return Encoding.GetEncoding("KOI8-U");

                case 2250: // Windows_1250

                    return Encoding.GetEncoding("windows-1250");

                case 2251: // Windows_1251

                    return Encoding.GetEncoding("windows-1251");

                case 2252: // Windows_1252

                    return Encoding.GetEncoding("windows-1252");

                case 2253: // Windows_1253

                    return Encoding.GetEncoding("windows-1253");

                case 2254: // Windows_1254

                    return Encoding.GetEncoding("windows-1254");

                case 2255: // Windows_1255

                    return Encoding.GetEncoding("windows-1255");

                case 2256: // Windows_1256

                    return Encoding.GetEncoding("windows-1256");

                case 2257: // Windows_1257

                    return Encoding.GetEncoding("windows-1257");

                case 2258: // Windows_1258

                    return Encoding.GetEncoding("windows-1258");

                default:

                    // Default to UTF-8
                    return Encoding.UTF8;
            }
        }

        /// <summary>
        /// Returns the configured CharacterEncoding unless EncodingOverride holds a replacement.
        /// Override keys are compared case-insensitively with the configured encoding's WebName,
        /// and the first matching key wins. The "*" key is used only when no specific key matched.
        /// For example, configured windows-1252 with overrides {"WINDOWS-1252": "utf-8", "*":
        /// "hp-roman8"} yields UTF-8, while configured iso-8859-1 with the same overrides yields
        /// HpRomanEncoding.
        /// </summary>
        public static Encoding GetLocalEncoding(LocalEncoding localEncoding)
        {
            if (localEncoding == null)
            {
                throw new ArgumentException("Missing local character encoding information", nameof(localEncoding));
            }

            // Check for encoding overrides in local encoding
            var encodingOverrides = localEncoding.EncodingOverride;
            // A null override collection skips every check and returns the configured encoding
            // unchanged.
            if (encodingOverrides != null)
            {
                // Check transition WebName first
                var webName = localEncoding.CharacterEncoding.WebName;
                foreach (var encoding in encodingOverrides)
                {
                    if (webName.Equals(encoding.Key, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Override values go through GetValidEncoding, so an unknown name throws
                        // instead of falling back to the configured encoding.
                        return GetValidEncoding(encoding.Value);
                    }
                }

                // Now check wildcard
                if (encodingOverrides.ContainsKey("*"))
                {
                    return GetValidEncoding(encodingOverrides["*"]);
                }
            }

            return localEncoding.CharacterEncoding;
        }

        /// <summary>
        /// Gets a valid Encoding for indicated Character Set.
        /// </summary>
        /// <param name="webName">The encoding to search for.</param>
        /// <returns>The valid <see cref="Encoding" /> for this <paramref name="webName"/>.</returns>
        private static Encoding GetValidEncoding(string webName)
        {
            if (webName == null)
            {
                throw new ArgumentException("WebName cannot be null", nameof(webName));
            }

            if (webName.Equals(_hpRoman8WebName, StringComparison.InvariantCultureIgnoreCase))
            {
                return new HpRomanEncoding();
            }

            // Searches the EncodingInfo list by Name, the IANA web name, ignoring case, so "UTF-8"
            // matches "utf-8". The first match is turned into an Encoding by GetEncoding().
            var matchedEncoding = Encoding.GetEncodings()
                .FirstOrDefault(info => info.Name.Equals(webName, StringComparison.InvariantCultureIgnoreCase));

            // A name with no match throws ArgumentException carrying that name. The exception
            // propagates through GetLocalEncoding out of EncodeOctetString.
            if (matchedEncoding == null)
            {
                throw new ArgumentException($"Invalid WebName \"{webName}\" for Encoding", nameof(webName));
            }

            return matchedEncoding.GetEncoding();
        }
    }

    /// <summary>
    /// Encoding class for HP-Roman8 encoding. Doesn't exist by default on .NET Core 3.0.
    /// </summary>
    public class HpRomanEncoding : Encoding
    {
        /// <summary>
        /// BodyName and HeaderName both reuse WebName, and the browser and mail flags below all
        /// report false.
        /// </summary>
        public override string BodyName => WebName;

        public override string HeaderName => WebName;

        public override bool IsBrowserDisplay => false;

        public override bool IsBrowserSave => false;

        public override bool IsMailNewsDisplay => false;

        public override bool IsMailNewsSave => false;

        public override string EncodingName => "HP-Roman8";

        public override string WebName => "hp-roman8";

        /// <summary>
        /// Reports 2004, the same number that GetEncoding maps to this class.
        /// </summary>
        public override int WindowsCodePage => 2004;


        /// <summary>
        /// Every character is exactly one byte and every byte one character, so this method and the
        /// other count and max-count methods return their input count unchanged; for example, 5
        /// chars need 5 bytes.
        /// </summary>
        public override int GetByteCount(char[] chars, int index, int count) =>
            count;

        public override int GetBytes(char[] chars, int charIndex, int charCount, byte[] bytes, int byteIndex)
        {
            for (var i = 0; i < charCount; i++)
            {
                // Reverse lookup: scans the map for the first entry whose value equals the
                // character and writes that entry's key. A character with no entry makes
                // FirstOrDefault return the default pair, so it is written as byte 0 rather than
                // rejected. The caller must size bytes to hold charCount entries from byteIndex,
                // or indexing throws IndexOutOfRangeException.
                bytes[byteIndex + i] = CharacterMap.FirstOrDefault(x => x.Value.Equals(chars[charIndex + i])).Key;
            }

            return charCount;
        }

        public override int GetCharCount(byte[] bytes, int index, int count) =>
            count;

        public override int GetChars(byte[] bytes, int byteIndex, int byteCount, char[] chars, int charIndex)
        {
            for (var i = 0; i < byteCount; i++)
            {
                // Direct lookup. The map has a key for every byte value from 0 through 255, so
                // every byte finds an entry.
                chars[charIndex + i] = CharacterMap[bytes[byteIndex + i]];
            }

            return byteCount;
        }

        public override int GetMaxByteCount(int charCount) =>
            charCount;

        public override int GetMaxCharCount(int byteCount) =>
            byteCount;
        
        /// <summary>
        /// Built once when the type is initialized and shared by every instance, for both decoding
        /// and encoding.
        /// </summary>
        private static readonly Dictionary<byte, char> CharacterMap = GetCharacterMap();
        /// <summary>
        /// Holds exactly one entry per byte value. Changes here affect GetChars directly and
        /// GetBytes through its reverse search.
        /// </summary>
        private static Dictionary<byte, char> GetCharacterMap() =>
            new Dictionary<byte, char>
            {
                { 0, (char)0}, { 1, (char)1}, { 2, (char)2}, { 3, (char)3}, { 4, (char)4}, { 5, (char)5}, { 6, (char)6}, { 7, (char)7},
                { 8, (char)8}, { 9, (char)9}, {10,(char)10}, {11,(char)11}, {12,(char)12}, {13,(char)13}, {14,(char)14}, {15,(char)15},
                {16,(char)16}, {17,(char)17}, {18,(char)18}, {19,(char)19}, {20,(char)20}, {21,(char)21}, {22,(char)22}, {23,(char)23},
                {24,(char)24}, {25,(char)25}, {26,(char)26}, {27,(char)27}, {28,(char)28}, {29,(char)29}, {30,(char)30}, {31,(char)31},
                {32,(char)32}, {33,(char)33}, {34,(char)34}, {35,(char)35}, {36,(char)36}, {37,(char)37}, {38,(char)38}, {39,(char)39},
                {40,(char)40}, {41,(char)41}, {42,(char)42}, {43,(char)43}, {44,(char)44}, {45,(char)45}, {46,(char)46}, {47,(char)47},
                {48,(char)48}, {49,(char)49}, {50,(char)50}, {51,(char)51}, {52,(char)52}, {53,(char)53}, {54,(char)54}, {55,(char)55},
                {56,(char)56}, {57,(char)57}, {58,(char)58}, {59,(char)59}, {60,(char)60}, {61,(char)61}, {62,(char)62}, {63,(char)63},
                {64,(char)64}, {65,(char)65}, {66,(char)66}, {67,(char)67}, {68,(char)68}, {69,(char)69}, {70,(char)70}, {71,(char)71},
                {72,(char)72}, {73,(char)73}, {74,(char)74}, {75,(char)75}, {76,(char)76}, {77,(char)77}, {78,(char)78}, {79,(char)79},
                {80,(char)80}, {81,(char)81}, {82,(char)82}, {83,(char)83}, {84,(char)84}, {85,(char)85}, {86,(char)86}, {87,(char)87},
                {88,(char)88}, {89,(char)89}, {90,(char)90}, {91,(char)91}, {92,(char)92}, {93,(char)93}, {94,(char)94}, {95,(char)95},
                {96,(char)96}, {97,(char)97}, {98,(char)98}, {99,(char)99}, {100,(char)100}, {101,(char)101}, {102,(char)102}, {103,(char)103},
                {104,(char)104}, {105,(char)105}, {106,(char)106}, {107,(char)107}, {108,(char)108}, {109,(char)109}, {110,(char)110}, {111,(char)111},
                {112,(char)112}, {113,(char)113}, {114,(char)114}, {115,(char)115}, {116,(char)116}, {117,(char)117}, {118,(char)118}, {119,(char)119},
                {120,(char)120}, {121,(char)121}, {122,(char)122}, {123,(char)123}, {124,(char)124}, {125,(char)125}, {126,(char)126}, {127,(char)127},
                {128,(char)128}, {129,(char)129}, {130,(char)130}, {131,(char)131}, {132,(char)132}, {133,(char)133}, {134,(char)134}, {135,(char)135},
                {136,(char)136}, {137,(char)137}, {138,(char)138}, {139,(char)139}, {140,(char)140}, {141,(char)141}, {142,(char)142}, {143,(char)143},
                {144,(char)144}, {145,(char)145}, {146,(char)146}, {147,(char)147}, {148,(char)148}, {149,(char)149}, {150,(char)150}, {151,(char)151},
                {152,(char)152}, {153,(char)153}, {154,(char)154}, {155,(char)155}, {156,(char)156}, {157,(char)157}, {158,(char)158}, {159,(char)159},
                {160,(char)160}, {161,(char)192}, {162,(char)194}, {163,(char)200}, {164,(char)202}, {165,(char)203}, {166,(char)206}, {167,(char)207},
                {168,(char)180}, {169,(char)715}, {170,(char)710}, {171,(char)168}, {172,(char)732}, {173,(char)217}, {174,(char)219}, 
                {175,(char)0x20A4}, {176,(char)175}, {177,(char)221}, {178,(char)253}, {179,(char)176}, {180, (char)199}, {181,(char)231}, 
                {182,(char)209}, {183,(char)241}, {184,(char)161}, {185,(char)191}, {186,(char)164}, {187,(char)163}, {188,(char)165}, {189,(char)167},
                {190,(char)402}, {191,(char)162}, {192,(char)226}, {193,(char)234}, {194,(char)244}, {195,(char)251}, {196,(char)225}, {197,(char)233},
                {198,(char)243}, {199,(char)250}, {200,(char)224}, {201,(char)232}, {202,(char)242}, {203,(char)249}, {204,(char)228}, {205,(char)235},
                {206,(char)246}, {207,(char)252}, {208,(char)197}, {209,(char)238}, {210,(char)216}, {211,(char)198}, {212,(char)229}, {213,(char)237},
                {214,(char)248}, {215,(char)230}, {216,(char)196}, {217,(char)236}, {218,(char)214}, {219,(char)220}, {220,(char)201}, {221,(char)239},
                {222,(char)223}, {223,(char)212}, {224,(char)193}, {225,(char)195}, {226,(char)227}, {227,(char)208}, {228,(char)240}, {229,(char)205},
                {230,(char)204}, {231,(char)211}, {232,(char)210}, {233,(char)213}, {234,(char)245}, {235,(char)352}, {236,(char)353}, {237,(char)218},
                {238,(char)376}, {239,(char)255}, {240,(char)222}, {241,(char)254}, {242,(char)183}, {243,(char)181}, {244,(char)182}, {245,(char)190},
                {246,(char)8212}, {247,(char)188}, {248,(char)189}, {249,(char)170}, {250,(char)186}, {251,(char)171}, {252,(char)9632}, {253,(char)187},
                {254,(char)177}, {255,(char)0}
            };

    }

}

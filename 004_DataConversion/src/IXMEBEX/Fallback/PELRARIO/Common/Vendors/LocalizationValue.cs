/*
 * Holds a generated device's language, country, character set, vendor, model description and
 * enterprise numbers, and turns the character set into the text encoding used to read OID values.
 * Encoding(oid) first maps the character-set name to a base encoding, then builds an
 * EncodingResolver from that base plus the vendor data, and asks it for the encoding of the given
 * OID. Both the base encoding and the resolver are cached in fields after they are first built.
 * Blank character sets, exceptions and null results all fall back to UTF-8, and IsEncodingSet
 * records whether a resolved encoding was ever returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;
using DataConversion;

namespace IXMEBEX.Fallback.PELRARIO.Common.Vendors
{
    /// <summary>
    /// Class containing the localization information needed for a generated device
    /// 
    /// This information is used to override various elements of devices that are not localized.
    /// </summary>
    public class LocalizationValue
    {
        /// <summary>
        /// Static logger shared by every instance; it is used only by the catch block in
        /// Encoding(oid).
        /// </summary>
        private static readonly AppendedLogger Log = AppendedLogger.GetLogger("IXMEBEX.Fallback.PELRARIO.Common");

        #region Properties

        /// <summary>
        /// True if the Encoding of the Value had been set from the OID mapping
        /// 
        /// Else false if it has defaulted to UTF8 encoding
        /// </summary>
        public bool IsEncodingSet { get; private set; }
        #endregion


        /// <summary>
        /// Leaves the string fields at their "" defaults and EnterpriseNumbers at null, so a
        /// resolver built from this instance receives a null list.
        /// </summary>
        public LocalizationValue()
        {
        }

        public LocalizationValue(string languageValue, string countryValue, string characterSetValue,
            string vendorValue, List<string>enterpriseNumbers, string modelDescriptionValue)
        {
            // languageValue and vendorValue must be non-null, since ToUpper and Trim are called on
            // them; e.g. "en" is stored as "EN", while Country and CharacterSet are stored
            // unchanged.
            this.Language = languageValue.ToUpper();
            this.Country = countryValue;
            this.CharacterSet = characterSetValue;
            this.ModelDescription = modelDescriptionValue;
            // Vendor is trimmed and uppercased, so " abc " becomes "ABC" before the resolver sees
            // it.
            this.Vendor = vendorValue.Trim().ToUpper();
            // The caller's list reference is stored, not copied, so later changes the caller makes
            // to that list are visible here.
            this.EnterpriseNumbers = enterpriseNumbers;
        }

        #region Fields

        /// <summary>
        /// These fields default to "" rather than null, so the blank check in Encoding(oid) treats
        /// an unset CharacterSet as "no mapping".
        /// </summary>
        protected internal string Country = "";
        protected internal string CharacterSet = "";
        protected internal string ModelDescription = "";
        protected internal string Vendor = "";
        public string Language = "";

        /// <summary>
        /// Null unless supplied through the six-argument constructor.
        /// </summary>
        protected internal List<string> EnterpriseNumbers;

        /// <summary>
        /// Cached result of GetEncodingFromCharacterSet; it stays null when the name is not in the
        /// table, so the lookup runs again on the next call.
        /// </summary>
        private Encoding _localizedEncoding;
        /// <summary>
        /// Built once, from whatever _localizedEncoding held at that moment (possibly null), and
        /// reused for every later OID.
        /// </summary>
        private EncodingResolver _vendorEncoding;

        #endregion

        #region Methods

        /// <summary>
        /// Gets the Encoding for the value of a Oid.
        /// Returns default UTF-8 if no mapping OID is found.
        /// </summary>
        /// <param name="oid"></param>
        /// <returns>The Encoding for an Oid Value</returns>
        public Encoding Encoding(string oid)
        {
            // Stays null unless the resolver yields an encoding, which sends control to the UTF-8
            // fallback below.
            Encoding encoding = null;
            try
            {
                // Without a character-set name no resolver is built and the result is always
                // UTF-8.
                if (!CharacterSet.IsNullOrWhiteSpace())
                {
                    if (_localizedEncoding == null)
                    {
                        // An unsupported name makes GetEncoding throw here; the catch below logs
                        // it and the call returns UTF-8.
                        _localizedEncoding = GetEncodingFromCharacterSet(CharacterSet);
                    }

                    if (_vendorEncoding == null)
                    {
                        // Vendor, model description and enterprise numbers are captured at first
                        // build; changing those fields afterwards does not affect the cached
                        // resolver.
                        _vendorEncoding = new EncodingResolver(
                            _localizedEncoding, Vendor, ModelDescription, EnterpriseNumbers);
                    }

                    encoding = _vendorEncoding.SelectEncoding(oid);
                }
                // Else leave it as UTF8

            }
            catch (Exception ex)
            {
                // Exceptions are swallowed: only the message is logged as an error, and the stack
                // trace is produced lazily at trace level.
                Log.Error("Error generating Fallback Device.", ex.Message);
                Log.Trace(() => ex.StackTrace);
            }

            // IsEncodingSet is only ever set to true, never reset, so it stays true once any OID
            // got a resolved encoding.
            if (encoding != null)
            {
                IsEncodingSet = true;
                return encoding;
            }
            // Returned for blank character sets, failures, and OIDs for which the resolver gives
            // null.
            return System.Text.Encoding.GetEncoding("UTF-8");
        }

        /// <summary>
        /// Maps a character-set name to an encoding; several names share one target, e.g. "IBM850",
        /// "csibm861" and "ibm861" all give iso-8859-1, and unknown names give null.
        /// </summary>
        private static Encoding GetEncodingFromCharacterSet(string characterSet)
        {
            // Only surrounding whitespace is removed; matching is case-sensitive, so "utf-8" and
            // "UTF-8" match but "Utf-8" falls to the default.
            switch (characterSet.Trim())
            {
                case "IBM437":
                    return System.Text.Encoding.GetEncoding("ascii");
                case "IBM850":
                    return System.Text.Encoding.GetEncoding("iso-8859-1");
                case "IBM852":
                    return System.Text.Encoding.GetEncoding("iso-8859-2");
                case "IBM862":
                    return System.Text.Encoding.GetEncoding("iso-8859-15");
                case "UTF-8":
                    return System.Text.Encoding.UTF8;
                case "cp866":
                    return System.Text.Encoding.GetEncoding("windows-1251");
                case "csibm861":
                    return System.Text.Encoding.GetEncoding("iso-8859-1");
                case "ibm-437":
                    return System.Text.Encoding.GetEncoding("iso-8859-2");
                case "ibm-862":
                    return System.Text.Encoding.GetEncoding("iso-8859-15");
                case "ibm852":
                    return System.Text.Encoding.GetEncoding("iso-8859-2");
                case "ibm861":
                    return System.Text.Encoding.GetEncoding("iso-8859-1");
                case "iso-8859-2":
                    return System.Text.Encoding.GetEncoding("iso-8859-2");
                case "iso-8859-5":
                    return System.Text.Encoding.GetEncoding("iso-8859-5");
                case "koi8-s":
                    return System.Text.Encoding.GetEncoding("iso-8859-5");
                case "koi8-u":
                    return System.Text.Encoding.GetEncoding("iso-8859-5");
                case "koi8-URe":
                    return System.Text.Encoding.GetEncoding("iso-8859-5");
                case "off":
                    // A fresh ByteCharEncoding instance is created on each lookup of "off" rather
                    // than fetched by name.
                    return new ByteCharEncoding();
                case "unicode":
                    return System.Text.Encoding.GetEncoding("utf-16");
                case "utf-8":
                    return System.Text.Encoding.UTF8;
                case "x-sjis":
                    return System.Text.Encoding.GetEncoding("shift-jis");
                case "iso-8859-t":
                    return System.Text.Encoding.GetEncoding("iso-8859-2");
                case "iso-8859-7":
                    return System.Text.Encoding.GetEncoding("iso-8859-7");
                case "TIS-620":
                    return System.Text.Encoding.GetEncoding("iso-8859-11");
                case "windows-874":
                    return System.Text.Encoding.GetEncoding("iso-8859-11");
                case "Big-5":
                    return System.Text.Encoding.GetEncoding("windows-950");
                case "chinesebig5":
                    return System.Text.Encoding.GetEncoding("windows-950");
                case "csWindows31J":
                    return System.Text.Encoding.GetEncoding("shift-jis");
                case "GOT-HZ":
                    return System.Text.Encoding.GetEncoding("windows-936");
                case "EUCKR":
                    return System.Text.Encoding.GetEncoding("ks_c_5601-1987");
                case "euc-kr":
                    return System.Text.Encoding.GetEncoding("ks_c_5601-1987");
                case "EUC-JP":
                    return System.Text.Encoding.GetEncoding("euc-jp");
                case "cseucjpv2":
                    return System.Text.Encoding.GetEncoding("euc-jp");
                case "shift_jis":
                    return System.Text.Encoding.GetEncoding("shift-jis");
                case "windows-31J":
                    return System.Text.Encoding.GetEncoding("shift-jis");
                case "IBM858":
                    return System.Text.Encoding.GetEncoding("iso-8859-1");
                case "ISO646-HU1":
                    return System.Text.Encoding.GetEncoding("iso-8859-2");
                case "ISO646-US2":
                    return System.Text.Encoding.GetEncoding("iso-8859-1");
                case "ISO-8859-1":
                    return System.Text.Encoding.GetEncoding("iso-8859-1");
                case "ISO-8859-2":
                    return System.Text.Encoding.GetEncoding("iso-8859-2");
                case "ISO-8859-3":
                    return System.Text.Encoding.GetEncoding("iso-8859-3");
                case "ISO-8859-4":
                    return System.Text.Encoding.GetEncoding("iso-8859-4");
                case "ISO-8859-5":
                    return System.Text.Encoding.GetEncoding("iso-8859-5");
                case "ISO-8859-6":
                    return System.Text.Encoding.GetEncoding("iso-8859-6");
                case "ISO-8859-7":
                    return System.Text.Encoding.GetEncoding("iso-8859-7");
                case "ISO-8859-8":
                    return System.Text.Encoding.GetEncoding("iso-8859-8");
                case "ISO-8859-9":
                    return System.Text.Encoding.GetEncoding("iso-8859-9");
                case "ISO-8859-11":
                    return System.Text.Encoding.GetEncoding("iso-8859-11");
                case "ISO-8859-12":
                    return System.Text.Encoding.GetEncoding("iso-8859-12");
                case "ISO-8859-15":
                    return System.Text.Encoding.GetEncoding("iso-8859-15");
                case "GB2312":
                    return System.Text.Encoding.GetEncoding("windows-936");
                // Null here makes Encoding(oid) pass a null base encoding to the resolver.
                default:
                    return null;
            }
        }
        #endregion
    }

}

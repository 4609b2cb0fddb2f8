/*
 * Chooses a text Encoding for a device from a configured encoding name, a model name, optional
 * feature flags and, at call time, a system description string. The constructor may first swap the
 * encoding name based on the features. Initialize then works out resolvedEncoding once, mostly by
 * comparing the supplied default encoding with fixed candidates. SelectEncoding starts from that
 * stored result and replaces it when the description begins with certain prefixes. Either step can
 * leave the result null, so callers must handle a null Encoding.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;

namespace DataConversion
{
    class EncodingResolver
    {
        private readonly Encoding defaultEncoding;
        private readonly string modelName;
        private readonly string encodingName;
        /// <summary>
        /// Set only by Initialize and never changed afterwards; stays null when the name matches no
        /// case or when a case's condition fails.
        /// </summary>
        private Encoding resolvedEncoding;

        public EncodingResolver(Encoding defaultEncoding, string encodingName, string modelName, ICollection<string> features)
        {
            this.defaultEncoding = defaultEncoding;
            this.modelName = modelName;
            this.encodingName = encodingName;
            // The swap must happen before Initialize, because the switch reads the swapped name;
            // null features keep the name as given. Example: "UTF-7" with the feature
            // "discoveryEnterpriseSearch" becomes "ASCII", so resolvedEncoding becomes
            // defaultEncoding.
            if (features != null)
            {
                if (encodingName == "UTF-7" && features.Contains("discoveryEnterpriseSearch"))
                {
                    this.encodingName = "ASCII";
                }
                else if (encodingName != null && encodingName.StartsWith("Cp") && features.Contains("PF502") && !KeywordMatcher.IsAutoSense(this.modelName))
                {
                    // Applies only to names that begin with "Cp", when the PF502 feature is
                    // present and KeywordMatcher.IsAutoSense returns false for the model name.
                    this.encodingName = "UTF-8";
                }
            }
            Initialize();
        }

        private void Initialize()
        {
            // A blank name leaves resolvedEncoding null; SelectEncoding also returns null for a
            // blank name.
            if (encodingName.IsNullOrWhiteSpace())
                return;
            switch (encodingName)
            {
                case "UTF-16":
                    // The default is kept only if it equals the UTF-16 encoding; any other default
                    // gives ASCII.
                    resolvedEncoding = Encoding
                                           .GetEncoding("utf-16")
                                           .Equals(defaultEncoding)
                                              ? defaultEncoding
                                              : Encoding.ASCII;
                    break;
                case "UTF-7":
                    resolvedEncoding = new ByteCharEncoding().Equals(defaultEncoding)
                                           ? defaultEncoding
                                           : Encoding.UTF8;
                    break;
                case "ISO-8859-1":
                    // Without an auto-sense model this case leaves resolvedEncoding null.
                    if (KeywordMatcher.IsAutoSense(modelName))
                        resolvedEncoding = defaultEncoding;
                    break;
                case "UTF-8":
                    // UTF-8 replaces the default only when the default is UTF-7; any other default
                    // is kept.
                    resolvedEncoding = Encoding
                                           .GetEncoding("UTF-7")
                                           .Equals(defaultEncoding)
                                              ? Encoding.GetEncoding("UTF-8")
                                              : defaultEncoding;
                    break;
                case "ISO-8859-2":
                    // Three outcomes: a UTF-8 default is kept, a default equal to a new
                    // ByteCharEncoding gives UTF-8, and any other default leaves null.
                    if (Encoding.UTF8.Equals(defaultEncoding))
                        resolvedEncoding = defaultEncoding;
                    else if (new ByteCharEncoding().Equals(defaultEncoding))
                        resolvedEncoding = Encoding.UTF8;
                    break;
                case "EUC-JP":
                    // The default is kept only when it equals EUC-KR; otherwise the result stays
                    // null.
                    if (Encoding.GetEncoding("EUC-KR").Equals(defaultEncoding))
                        resolvedEncoding = defaultEncoding;
                    break;
                case "ASCII":
                    resolvedEncoding = defaultEncoding;
                    break;
            }
        }

        /// <summary>
        /// Returns null when the name is blank or the description is blank or begins with "SNMPv".
        /// Otherwise it starts from resolvedEncoding and applies one override chosen by encoding
        /// name and description prefix.
        /// </summary>
        public Encoding SelectEncoding(string systemDescription)
        {
            if (encodingName.IsNullOrWhiteSpace())
            {
                return null;
            }
            if (systemDescription.IsNullOrWhiteSpace() || systemDescription.StartsWith("SNMPv"))
            {
                return null;
            }
            Encoding encoding = resolvedEncoding;
            if (encodingName == "UTF-7")
            {
                if (
                    ModelNameChecker.HasMarker(modelName)
                        && systemDescription.StartsWith("Microsoft Windows NT 5.1"))
                {
                    encoding = defaultEncoding;
                }
            }
            else if (encodingName == "UTF-16")
            {
                // Example: with the name "UTF-16" and the description "HP LaserJet 400", the
                // result is UTF-8 even when Initialize chose ASCII.
                if (systemDescription.StartsWith("MPS-800")
                    || systemDescription.StartsWith("HP Business Inkjet")
                    || systemDescription.StartsWith("HP LaserJet"))
                {
                    encoding = Encoding.UTF8;
                }
            }
            else if (encodingName == "ISO-8859-1")
            {
                if (KeywordMatcher.IsAutoSense(modelName)
                    && systemDescription.StartsWith("Sharp"))
                {
                    encoding = Encoding.UTF8;
                }
            }
            else if (encodingName == "ISO-8859-2")
            {
                // Xerox is checked before Sharp. Encoding.Unicode is UTF-16 little-endian.
                if (systemDescription.StartsWith("Xerox"))
                {
                    encoding = Encoding.Unicode;
                }
                else if (systemDescription.StartsWith("Sharp"))
                {
                    encoding = Encoding.GetEncoding("UTF-8");
                }
            }
            // This can still be null when resolvedEncoding was null and no prefix override
            // applied.
            return encoding;
        }
    }
}

/*
 * Builds a dotted meter key from a family name and the first run of four letters and six digits
 * found in a serial text. It returns an empty string when either input is blank or no such run is
 * present.
 */
namespace DataConversion {
    using System.Linq;
    
    
    internal class ValueNormalizer {
        
        public static string BuildNormalizedKey(string familyName, string serialText) {
            string key = string.Empty;
            if ((IXMEBEX.Fallback.PELRARIO.Common.Helpers.HelperExtensions.IsNullOrWhiteSpace(familyName) 
                        || IXMEBEX.Fallback.PELRARIO.Common.Helpers.HelperExtensions.IsNullOrWhiteSpace(serialText))) {
                return key;
            }
            // For example, familyName " dc4.abc " with serial "sn abcd123456x" yields
            // "DCSDK.ABC.Meters.ABCD123456.", because "DC4." is removed only after uppercasing.
            System.Text.RegularExpressions.Match match = System.Text.RegularExpressions.Regex.Match(serialText, "([a-zA-Z]{4}\\d{6})", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if ((match.Success 
                        && (match.Groups.Count > 1))) {
                familyName = familyName.Trim().ToUpper().Replace("DC4.", "");
                string[] parts = new string[5];
                parts[0] = "DCSDK.";
                parts[1] = familyName;
                parts[2] = ".Meters.";
                parts[3] = match.Groups[1].Value.ToUpper();
                parts[4] = ".";
                key = string.Concat(parts);
            }
            return key;
        }
    }
}

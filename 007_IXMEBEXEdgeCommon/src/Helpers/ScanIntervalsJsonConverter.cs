/*
 * Reads and writes ScanIntervals values for Newtonsoft.Json, accepting legacy single-digit codes,
 * other numbers, comma-separated names and single names, and writing the enum's ToString text back
 * out. ReadJson sorts the raw token with one regex and picks a parse path by which named group
 * matched. Validation decides whether null, blank or unknown-number input throws or falls back to
 * None, or to null for ScanIntervals?. The converter holds no state beyond Validation.
 */
using IXMEBEX.Edge.Common.Models;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace IXMEBEX.Edge.Common.Helpers
{
    /// <summary>
    /// Newtonsoft json serializer is not able to deserialize "scanOids" entries in devices.json.
    /// </summary>
    public class ScanIntervalsJsonConverter : JsonConverter
    {
        public ScanIntervalsJsonConverter(ValidationType validation)
        {
            Validation = validation;
        }

        public override bool CanConvert(Type objectType)
        {
            // Matching the nullable type too lets one registered converter serve both
            // ScanIntervals and ScanIntervals? properties; ReadJson then uses objectType to decide
            // whether null is a possible result.
            return objectType == typeof(ScanIntervals) || objectType == typeof(ScanIntervals?);
        }

        public ValidationType Validation { get; }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // A JSON null token leaves Value null: a nullable target gets null, Strict throws, and
            // Loose gives a non-nullable target ScanIntervals.None. Numeric tokens reach the regex
            // through ToString, so 3 and "3" parse the same.
            if (reader.Value == null)
            {
                if (objectType == typeof(ScanIntervals?))
                    return null;
                else if (Validation == ValidationType.Strict)
                    throw new ArgumentException("Null ScanIntervals value");
                else
                    return ScanIntervals.None;
            }

            // Order matters here to keep number prefix std and enum obj/act scan.
            var match = Regex.Match(reader.Value.ToString(), @"^\s*(?:
                    (?<oldInt>[123456])
                    |(?<int>\d+)
                    |(?:(?<str>[a-z]+)(?:_primary)?(?:\s*,\s*)?)+
                    |(?<other>\S.*)
                )\s*$", RegexOptions.IgnoreCase | RegexOptions.IgnorePatternWhitespace);
            // The str group captures each word of a comma-separated list without any _primary
            // suffix, and the words are joined for Enum.Parse, which ORs them: "standard_primary,
            // actinic" becomes Standard | Actinic. This branch also reads back what WriteJson
            // writes for combined values.
            if (match.Groups["str"].Success)
                return (ScanIntervals)Enum.Parse(typeof(ScanIntervals),
                            string.Join(",", match.Groups["str"].Captures.Cast<Capture>().Select(x => x.Value)),
                            ignoreCase: true);
            else if (match.Groups["other"].Success)
                return (ScanIntervals)Enum.Parse(typeof(ScanIntervals), match.Groups["other"].Value, ignoreCase: true);
            else if (match.Groups["oldInt"].Success)
                switch (match.Groups["oldInt"].Value)
                {
                    // A lone digit 1 to 6 is taken by oldInt before int can see it, so these
                    // legacy codes map through this table rather than through the enum's own
                    // numeric values.
                    case "1":
                        return ScanIntervals.Standard;
                    case "2":
                        return ScanIntervals.StandardFull;
                    case "3":
                        return ScanIntervals.ObjectScan;
                    case "4":
                        return ScanIntervals.Actinic;
                    case "5":
                        return ScanIntervals.ActScan;
                    case "6":
                        return ScanIntervals.OnsiteScan;
                    default:
                        break;
                }
            else if (match.Groups["int"].Success)
            {
                // Multi-digit numbers, and 0, 7, 8 or 9, are parsed as raw enum values. Enum.Parse
                // accepts a number with no matching name, so in Strict mode a ToString that still
                // starts with a digit means no name covers the value, and it is rejected.
                var value = (ScanIntervals)Enum.Parse(typeof(ScanIntervals), match.Groups["int"].Value);
                if (Validation == ValidationType.Strict && Regex.Match(value.ToString(), @"^[0-9]").Success)
                    throw new ArgumentException($"Unrecognized ScanIntervals value '{value}'");
                return value;
            }

            // Reached for blank or whitespace-only text, which no regex alternative matches
            // because other needs a non-space character.
            if (Validation == ValidationType.Strict)
                throw new ArgumentException("Null or empty ScanIntervals value");
            else
                return (objectType == typeof(ScanIntervals?) ? (ScanIntervals?)null : ScanIntervals.None);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // Writes the enum's ToString text, either a single name or a comma-and-space list for
            // combined flags, which the str branch accepts on read.
            writer.WriteValue(value.ToString());
        }

        public enum ValidationType
        {
            Loose,
            Strict
        }
    }
}

/*
 * String helpers: a match-any containment test, a search for the Nth non-overlapping occurrence of
 * a substring, and a filename cleaner that turns characters the platform rejects in file names
 * into hyphens.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class StringExtensions
    {
        /// <summary>
        /// Uses ordinal comparison and ignores case by default. Returns false when no search values
        /// are passed, and stops at the first value found.
        /// </summary>
        public static bool ContainsAny(this string stringValue, bool caseInsensitive = true, params string[] stringValues)
        {
            return stringValues.Any(x => stringValue.Contains(x, caseInsensitive ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal));
        }
        public static int GetNthIndexOf(this string stringValue, string searchString, int instanceNumber, int startIndex = 0, bool caseSensitive = false)
        {
            if (stringValue.IsNullOrEmpty())
                throw new ArgumentNullException("stringValue");
            if (searchString.IsNullOrEmpty())
                throw new ArgumentNullException("searchString");
            if (instanceNumber < 1)
            {
                throw new ArgumentOutOfRangeException("instanceNumber",
                    "Instance number must be greater than 0");
            }
            if (startIndex < 0)
            {
                throw new ArgumentOutOfRangeException("startIndex",
                    "StartIndex must be greater or equal to 0");
            }

            int pos = stringValue.IndexOf(searchString, startIndex, caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
            // Matched against the Nth instance
            if (pos < 0 || instanceNumber == 1)
                return pos;

            // The loop repeats the first search and then moves past each match, so overlapping
            // matches are not counted. For "a,b,c" with "," and instanceNumber 2 it finds 1, then
            // 3, and returns 3. If there are fewer than instanceNumber matches, it returns -1.
            int searchStringLength = searchString.Length;
            for (int i = 1; i <= instanceNumber; i++)
            {
                pos = stringValue.IndexOf(searchString, startIndex, caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
                if (pos < 0)
                {
                    break;
                }

                startIndex = pos + searchStringLength;
            }

            return pos;
        }

        public static string SanitizeFilename(this string filename)
            {
                // First alternative: a run of trailing dots at the end, together with any invalid
                // characters just before it, becomes a single hyphen. Second alternative: any
                // other invalid character becomes a hyphen. So "report." gives "report-" and "a/b"
                // gives "a-b".
                string invalidChars = $@"([{Regex.Escape(new string(System.IO.Path.GetInvalidFileNameChars()))}]*\.+$)|([{Regex.Escape(new string(System.IO.Path.GetInvalidFileNameChars()))}])";

                return Regex.Replace(filename, invalidChars, "-");
            }
    }
}

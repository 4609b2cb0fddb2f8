/*
 * Tests whether a string, once uppercased, contains one string-table keyword. A null or blank
 * input returns a stored flag instead.
 */
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;

namespace DataConversion
{
    internal class KeywordMatcher
    {
        public KeywordMatcher()
        {
        }

        public static bool IsAutoSense(string value)
        {
            if (!value.IsNullOrWhiteSpace())
            {
                return value.ToUpper().Contains(StringTable.Get(17120));
            }

            return EmbeddedDataReader.ReadInt32(2392) != 0;
        }
    }
}

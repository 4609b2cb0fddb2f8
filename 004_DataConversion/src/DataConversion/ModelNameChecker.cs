/*
 * Tests whether an uppercased string contains a single string-table marker. A null or blank input
 * returns a stored flag instead.
 */
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;

namespace DataConversion
{
    internal class ModelNameChecker
    {
        public ModelNameChecker()
        {
        }

        public static bool HasMarker(string value)
        {
            // The blank check comes first so that ToUpper is never called on null.
            if (!value.IsNullOrWhiteSpace())
            {
                return value.ToUpper().Contains(StringTable.Get(17430));
            }

            return EmbeddedDataReader.ReadInt32(2468) != 0;
        }
    }
}

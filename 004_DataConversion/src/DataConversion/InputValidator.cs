/*
 * Decides whether text should be rejected: after normalizing to trimmed uppercase, blank text or
 * text containing any of seven table strings returns true.
 */
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;

namespace DataConversion
{
    class InputValidator
    {
        public static bool ContainsSuspiciousText(string text)
        {
            // Null becomes empty first, so null, "" and "   " all reach the blank check as "" and
            // return true.
            string value = (text ?? string.Empty).Trim().ToUpper();

            if (value.IsNullOrWhiteSpace())
                return true;
            else if (
                value.ToUpper().Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(11121)) ||
                value.ToUpper().Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(11138)) ||
                value.ToUpper().Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(11155)) ||
                value.ToUpper().Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(11172)) ||
                value.ToUpper().Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(11189)) ||
                value.ToUpper().Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(11206)) ||
                value.ToUpper().Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(11223))
                )
               { return true; }

            // Reached only by nonblank text that matches none of the seven entries.
            return false;
        }
    }
}

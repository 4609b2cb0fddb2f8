/*
 * Maps a trimmed token to one of three string-table entries. Two specific inputs each get their
 * own replacement, and every other input gets a common default.
 */
namespace DataConversion
{
    internal class TokenNormalizer
    {
        public static string NormalizeToken(string S)
        {
            // A null input throws here.
            string SS = S.Trim();
            if (SS == StringTable.GetString(19806))
            {
                return StringTable.GetString(19812);
            }
            else
            {
                if (SS == StringTable.GetString(19809))
                {
                    return StringTable.GetString(19829);
                }
                else
                {
                    return StringTable.GetString(19844);
                }
            }
        }
    }
}

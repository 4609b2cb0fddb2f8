/*
 * Holds three key names as static, mutable fields shared across the process. None of them is set
 * here.
 */
namespace DataConversion
{
    internal class ConfigKeys
    {
        internal static string PrimaryKeyName;
        internal static string SecondaryKeyName;
        internal static string TertiaryKeyName;

        public ConfigKeys()
        {
        }
    }
}

using System.Linq;

namespace Snmp
{
    internal static class SnmpValueConverter
    {
        /// <summary>
        /// Removes from a text value each character whose code is below <paramref name="firstTextChar"/> (the control
        /// characters a device puts into its text to change how it is shown); any other value is returned as it is.
        /// </summary>
        internal static object StripMicroFocusTextModifierChars(object value, int firstTextChar)
        {
            string text = value as string;
            return text == null ? value : new string(text.Where(c => c >= firstTextChar).ToArray());
        }
    }
}

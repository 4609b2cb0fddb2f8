/*
 * Two assignable shared strings, null until some code sets them.
 */
namespace DataConversion
{
    class TextConstants
    {
        internal static string LabelText;
        internal static string FallbackText;
    }
}

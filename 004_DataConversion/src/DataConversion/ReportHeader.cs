/*
 * Builds a header string from a string-table entry followed by the assembly version.
 */
namespace DataConversion
{
    internal class ReportHeader
    {
        public static string BuildHeader()
        {
            return StringTable.GetString(19853) + new AssemblyVersionInfo().Version;
        }
    }
}

using System.Resources;

namespace AuditExport
{
    // The obfuscator's encoded string table of this assembly. Its resource is not in the repository: no string is
    // decoded here, and every read fails as it does when the resource is missing.
    internal static class c88adbdd30f4188a037e7890722bd5aab
    {
        internal static string c85148a9403e6ab94c72458cb0bc361bf(int offset)
        {
            throw new MissingManifestResourceException(typeof(c88adbdd30f4188a037e7890722bd5aab).FullName);
        }
    }
}

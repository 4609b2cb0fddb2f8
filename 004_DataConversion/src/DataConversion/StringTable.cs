using System.Resources;

namespace DataConversion
{
    // The obfuscator's encoded string table of this assembly, read under three names. Its resource is not in the
    // repository: no string is decoded here, and every read fails as it does when the resource is missing.
    internal static class StringTable
    {
        internal static string Get(int offset)
        {
            throw new MissingManifestResourceException(typeof(StringTable).FullName);
        }

        internal static string GetString(int offset) => Get(offset);

        internal static string c85148a9403e6ab94c72458cb0bc361bf(int offset) => Get(offset);
    }

    // The obfuscator's table of embedded numbers of this assembly. Its resource is not in the repository: no number is
    // decoded here, and every read fails as it does when the resource is missing.
    internal static class EmbeddedDataReader
    {
        internal static int ReadInt32(int offset)
        {
            throw new MissingManifestResourceException(typeof(EmbeddedDataReader).FullName);
        }

        internal static long ReadInt64(int offset) => ReadInt32(offset);

        internal static double ReadDouble(int offset) => ReadInt32(offset);
    }
}

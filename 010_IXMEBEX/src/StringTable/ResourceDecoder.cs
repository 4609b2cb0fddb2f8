using System.IO;
using System.Resources;

namespace StringTable
{
    /// <summary>
    /// The decoder of this assembly's encoded string resource. That resource is not part of this repository,
    /// so reading the string table fails here as it does wherever the resource is missing.
    /// </summary>
    internal static class ResourceDecoder
    {
        internal static byte[] Decode(long key, Stream resource)
            => throw new MissingManifestResourceException("The encoded string resource of " + typeof(ResourceDecoder).Assembly.GetName().Name + " is not present.");
    }
}

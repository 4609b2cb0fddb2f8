/*
 * Extension helpers that write byte or text entries into a ZipArchive and read every entry of an
 * in-memory zip back as name and byte pairs.
 */
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class ZipHelper
    {
        public static async Task AddFileAsync(this ZipArchive zip, string fileName, byte[] contents)
        {
            // The name passes through SanitizeFilename first; disposing the entry stream at the
            // end of the using block completes the entry.
            var entry = zip.CreateEntry(fileName.SanitizeFilename());
            using (var zipStream = entry.Open())
            {
                await zipStream.WriteAsync(contents, 0, contents.Length).ConfigureAwait(false);
            }
        }

        public static Task AddFileAsync(this ZipArchive zip, string fileName, string contents)
        {
            return AddFileAsync(zip, fileName, Encoding.UTF8.GetBytes(contents));
        }

        public static IEnumerable<KeyValuePair<string, byte[]>> Unzip(byte[] zipFileBytes)
        {
            using (var memoryStream = new MemoryStream(zipFileBytes))
            {
                // Entries are copied into a list before returning because the archive and stream
                // are disposed when this method exits, and a lazy sequence would then read a
                // closed archive.
                using (var zip = new ZipArchive(memoryStream))
                {
                    var extractedEntries = new List<KeyValuePair<string, byte[]>>();

                    foreach (var entry in zip.Entries)
                    {
                        if (entry != null)
                        {
                            using (var stream = entry.Open())
                            {
                                using (MemoryStream unzippedEntryStream = new MemoryStream())
                                {
                                    stream.CopyTo(unzippedEntryStream);
                                    // entry.Name drops any folder path, so two files with the same
                                    // name in different folders produce two pairs with the same
                                    // key.
                                    extractedEntries.Add(new KeyValuePair<string, byte[]>(entry.Name, unzippedEntryStream.ToArray()));
                                }
                            }
                        }
                    }

                    return extractedEntries;
                }
            }
        }
    }
}

/*
 * Creates a uniquely named directory under the system temp path at construction, and unless
 * RemoveOnDispose is cleared, deletes it with all its contents on Dispose; GetPath and
 * GetTempFileName place files inside it.
 */
using System;
using System.IO;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class TempDirectory : IDisposable
    {
        public TempDirectory(string prefix = "teltetia", bool removeOnDispose = true)
        {
            RemoveOnDispose = removeOnDispose;
            // The name is the prefix, a hyphen and a new GUID; a blank prefix drops the hyphen and
            // leaves only the GUID.
            Directory = Path.Combine(Path.GetTempPath(),
                    (prefix.IsNullOrWhiteSpace() ? string.Empty : prefix + '-') + System.Guid.NewGuid().ToString());
            System.IO.Directory.CreateDirectory(Directory);
        }

        public void Dispose()
        {
            if (RemoveOnDispose)
            {
                try
                {
                    // Delete failures are swallowed, so the directory may remain after Dispose.
                    System.IO.Directory.Delete(Directory, true);
                }
                catch (Exception) { /* consume */ }
            }
        }

        /// <summary>
        /// Remove directory when Dispose is called.
        /// </summary>
        public bool RemoveOnDispose { get; set; }
        public string Directory { get; }
        public string GetPath(string fileName) => Path.Combine(Directory, fileName);
        /// <summary>
        /// Creates an empty file named by a new GUID. Give the extension without its dot: "json"
        /// yields "&lt;guid&gt;.json".
        /// </summary>
        public string GetTempFileName(string extension = null)
        {
            var filename = GetPath(System.Guid.NewGuid().ToString() + (string.IsNullOrWhiteSpace(extension) ? "" : ("." + extension)));
            File.WriteAllBytes(filename, new byte[0]);
            return filename;
        }
    }
}

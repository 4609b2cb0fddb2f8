using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class RuntimePath
    {
        public RuntimePath(IEnumerable<string> systemDirectory, IEnumerable<string> subpath)
        {
            SystemDirectory = Path.Combine(systemDirectory.ToArray());
            Subpath = Path.Combine(subpath.ToArray());
        }
        public RuntimePath(string systemDirectory, IEnumerable<string> subpath) : this(new string[] { systemDirectory }, subpath)
        {
        }

        /// <summary>
        /// Common directory for all application runtimes.
        /// </summary>
        public string SystemDirectory { get; }

        /// <summary>
        /// Subpath defining root directory for our application runtime.
        /// </summary>
        public string Subpath { get; }

        /// <summary>
        /// Contains both SystemDirectory and Subpath.
        /// </summary>
        public string FullSubpath => Path.Combine((SystemDirectory ?? string.Empty), (Subpath ?? string.Empty));

        /// <summary>
        /// Root directory for our application runtime.
        /// </summary>
        public virtual string FullPath => FullSubpath;

        public override string ToString()
        {
            return FullPath;
        }

        public bool CreateWritable(ILogger log) => CheckSubdirectory(log, allowCreate: true, checkWritable: true);
        public bool Exists(ILogger log) => CheckSubdirectory(log, allowCreate: false, checkWritable: false);
        public bool ExistsAndWritable(ILogger log) => CheckSubdirectory(log, allowCreate: false, checkWritable: true);

        /// <summary>
        /// Checks that a directory exists under the given base folder, optionally creating it.
        /// </summary>
        /// <returns>True if the directory exists and, when requested, is writable by this user.</returns>
        protected bool CheckSubdirectory(ILogger log, bool allowCreate, bool checkWritable)
        {
            var exists = Directory.Exists(FullSubpath);
            if (!exists && !allowCreate && !checkWritable)
            {
                log?.Trace($"CheckSubdirectory {this}: Does not exist (FullSubpath, allowCreate=false)");
                return false;
            }
            if (!Directory.Exists(SystemDirectory))
            {
                log?.Trace($"CheckSubdirectory {this}: {SystemDirectory} does not exist (SystemDirectory)");
                return false;
            }

            try
            {
                if (allowCreate && !exists && !Directory.CreateDirectory(FullSubpath).Exists)
                {
                    log?.Trace($"CheckSubdirectory {this}: Failed to create");
                    return false;
                }
                if (checkWritable)
                {
                    using (var _ = File.Create(Path.Combine(FullSubpath, $"test{Guid.NewGuid()}.tmp"), 1, FileOptions.DeleteOnClose))
                    {
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                log?.Trace($"CheckSubdirectory {this}: Error {e.GetMessages(10)}");
                return false;
            }
        }
    }
}

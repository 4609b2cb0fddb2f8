/*
 * Keeps tray settings in an Hjson file whose stream stays held by the object. FindAndLoad tries a
 * current path, then a legacy path under roaming application data, and parses the first one that
 * opens into a comment-preserving object. Setting RemoteEnabled edits that object and rewrites the
 * whole file through the same stream.
 */
using System;
using System.IO;
using System.Text;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using Hjson;

namespace IXMEBEX.Edge.TrayIcon.Configuration
{
    public class TrayIconConfigFile : ITrayIconConfig
    {
        public const string ConfigFileName = "dcatray.config";

        public const string LegacyConfigFileName = "dcapulsetray.config";

        public TrayIconConfigFile(Stream configFile)
        {
            ConfigFileStream = configFile;
            ConfigJson = Load(ConfigFileStream);
        }

        protected Stream ConfigFileStream { get; set; }
        protected WscJsonObject ConfigJson { get; set; }

        protected static WscJsonObject Load(Stream stream)
        {
            stream.Seek(0, SeekOrigin.Begin);
            // Passing true leaves the stream open after the reader is disposed, since Save later
            // writes through it.
            using var reader = new StreamReader(stream, Encoding.UTF8, true, 2048, true);
            // The as cast gives null when the root isn't an object, which leaves ConfigJson null.
            return HjsonValue.Load(reader, new HjsonOptions { KeepWsc = true }) as WscJsonObject;
        }

        protected void Save()
        {
            // Save to memory first
            using var mem = new MemoryStream();
            // Serializing to memory first means an error here leaves the file untouched;
            // EmitRootBraces false writes the root without braces.
            HjsonValue.Save(ConfigJson, mem, new HjsonOptions { KeepWsc = true, EmitRootBraces = false });

            // Now write the final config from the memory usage
            ConfigFileStream.WriteAllTextAsync(mem).Wait();
        }

        #region Statics for Finding and Loading configs

        public static TrayIconConfigFile FindAndLoad()
        {
            var appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            var configFiles = new[]
            {
                new RuntimeFilePath(new[] { appData }, new[] { "PRIVILIX IXMEBEX" }, ConfigFileName),

                new RuntimeFilePath(new[] { appData, "DalmeBex IXMEBEX Pulse" }, LegacyConfigFileName)
                    .SetAllowCreate(false)
            };

            // Any exception while opening or parsing yields null, the same result as when no path
            // opens.
            try
            {
                foreach (var path in configFiles)
                {
                    if (path.TryOpenFile(
                        FileMode.Open,
                        FileAccess.ReadWrite,
                        FileShare.Read,
                        out var fileStream))
                    {
                        return new TrayIconConfigFile(fileStream);
                    }
                }

                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        #endregion

        #region Properties

        public bool? RemoteEnabled
        {
            get => ConfigJson.Qb("RemoteEnabled", false);
            set
            {
                // A null value stores JSON null rather than removing the key.
                ConfigJson["RemoteEnabled"] = value.HasValue ? (JsonValue)value.Value : null;
                Save();
            }
        }

        #endregion
    }
}

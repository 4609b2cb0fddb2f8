/*
 * Lazily loads and caches a configuration file, handing out a read-only copy or a writable one
 * that is created on demand, and disposes whatever it loaded. A read prefers a writable copy that
 * is already loaded, then a cached read-only copy. It falls back to loading or creating the
 * writable copy when the read-only load yields null. Once a writable copy exists, every later read
 * returns it.
 */
using System;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;

namespace IXMEBEX.Edge.Console
{
    internal class ConfigManager : IDisposable
    {
        public ConfigManager(
            IHostPlatform hostPlatform,
            Logger logger,
            string forceConfigFilePath = null,
            bool setRequiredValues = true)
        {
            HostPlatform = hostPlatform;
            Logger = logger;
            ForceConfigFilePath = forceConfigFilePath;
            SetRequiredValues = setRequiredValues;
        }

        private IxmebexConfigFile ConfigWrite { get; set; }
        private IxmebexConfigFile ConfigRead { get; set; }

        private IHostPlatform HostPlatform { get; }
        private Logger Logger { get; }
        private string ForceConfigFilePath { get; }
        private bool SetRequiredValues { get; }

        private bool _disposed;

        public async Task<IxmebexConfigFile> GetConfigRead()
        {
            // The assignment sits inside the parentheses, so a null from LoadReadOnly leaves
            // ConfigRead null and falls through to GetConfigWrite, which caches ConfigWrite; the
            // next call then stops at the first check.
            return ConfigWrite ?? (ConfigRead ?? (ConfigRead = await IxmebexConfigFile
                .LoadReadOnly(Logger, HostPlatform, ForceConfigFilePath)
                .ConfigureAwait(false)
            ) ?? await GetConfigWrite().ConfigureAwait(false));
        }

        public async Task<IxmebexConfigFile> GetConfigWrite()
        {
            return ConfigWrite ?? (
                ConfigWrite = await IxmebexConfigFile
                    .LoadOrCreate(Logger, HostPlatform, ForceConfigFilePath, SetRequiredValues)
                    .ConfigureAwait(false)
            );
        }

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;
            if (disposing)
            {
                // Both may be set when a read-only copy was loaded before a writable one was
                // requested.
                ConfigWrite?.Dispose();
                ConfigRead?.Dispose();
            }

            _disposed = true;
        }
    }
}

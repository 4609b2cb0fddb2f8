/*
 * Exposes server-supplied configuration through IIxmebexConfig by reading from an
 * IxmebexConfigRoot assigned after construction. Each forwarded setting reads the current root on
 * every access, so replacing the root changes all of them at once, with no caching. While no root
 * is assigned they all yield null, and settings the root does not carry always return null.
 */
using System.Collections.Generic;
using IXMEBEX.Edge.Common.Models;
using NLog;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public class ServerConfigAdapter : IIxmebexConfig
    {
        /// <summary>
        /// IxmebexConfigRoot is left null, so until it is set every property reads null.
        /// </summary>
        public ServerConfigAdapter()
        {
        }

        #region API Data

        /// <summary>
        /// This can be set at any time; the getters below keep no copy, so a new assignment takes
        /// effect on the next read.
        /// </summary>
        public IxmebexConfigRoot IxmebexConfigRoot { get; set; }

        /// <summary>
        /// The ?. operator gives null when no root is assigned. For example, SnmpTimeout is null
        /// before assignment and the root's value afterwards.
        /// </summary>
        public int? SnmpTimeout => IxmebexConfigRoot?.SnmpTimeout;
        public int? SnmpRetries => IxmebexConfigRoot?.SnmpRetries;
        public int? DnsTimeout => IxmebexConfigRoot?.DnsTimeout;

        public int? DisconnectedDeviceGracePeriod => IxmebexConfigRoot?.DisconnectedDeviceGracePeriod;

        public int? RegistryInterval => IxmebexConfigRoot?.RegistryInterval;

        public int? SnmpMaxConcurrent => IxmebexConfigRoot?.SnmpMaxConcurrent;
        public int? SnmpMaxPerTarget => IxmebexConfigRoot?.SnmpMaxPerTarget;

        public bool? Trace => IxmebexConfigRoot?.Trace;
        public bool? Debug => IxmebexConfigRoot?.Debug;
        /// <summary>
        /// Converts the root's LogLevelWrapper into NLog's LogLevel object, with one case per
        /// level.
        /// </summary>
        public LogLevel SnmpLogLevel
        {
            get
            {
                var logLevel = IxmebexConfigRoot?.SnmpLogLevel;
                // A missing root yields null here, not a default level.
                if(!logLevel.HasValue) return null;
                // For example, a root holding LogLevelWrapper.Warn returns LogLevel.Warn.
                switch (logLevel.Value)
                {
                    case LogLevelWrapper.Debug:
                        return LogLevel.Debug;
                    case LogLevelWrapper.Error:
                        return LogLevel.Error;
                    case LogLevelWrapper.Fatal:
                        return LogLevel.Fatal;
                    case LogLevelWrapper.Info:
                        return LogLevel.Info;
                    case LogLevelWrapper.Off:
                        return LogLevel.Off;
                    case LogLevelWrapper.Trace:
                        return LogLevel.Trace;
                    case LogLevelWrapper.Warn:
                        return LogLevel.Warn;
                }

                // This is reached for any wrapper value outside the seven cases, such as an
                // undefined number cast to the enum, and it gives null.
                return null;
            }
        }
        public int? LogStatsInterval => IxmebexConfigRoot?.LogStatsInterval;
        public int? MaxArchivedLogs => IxmebexConfigRoot?.MaxArchivedLogs;
        public bool? MemoryLogging => IxmebexConfigRoot?.MemoryLogging;

        public int? ServerPingInterval => IxmebexConfigRoot?.ServerPingInterval;

        public int? MaxScansInProgress => IxmebexConfigRoot?.MaxScansInProgress;


        #endregion API Data

        #region Props not in API Data
        /// <summary>
        /// The root does not supply these settings, so each returns null and is reachable only
        /// through an IIxmebexConfig reference.
        /// </summary>
        string IIxmebexConfig.ForceServer => null;
        string IIxmebexConfig.Server => null;
        IxmebexHubConnection.TransportMethod? IIxmebexConfig.Transport => null;
        
        IEnumerable<string> IIxmebexConfig.ForceScanRange => null;
        int? IIxmebexConfig.HubConnectionTimeout => null;
        string IIxmebexConfig.RegistrationServer => null;
        string IIxmebexConfig.RegistryPendingActions => null;
        string IIxmebexConfig.EdgeId => null;
        string IIxmebexConfig.Pin => null;
        string IIxmebexConfig.SharedKey => null;
        string IIxmebexConfig.LogFolder => null;
        string IIxmebexConfig.LocalWebPort => null;
        string IIxmebexConfig.Seed => null;
        ReleaseChannel? IIxmebexConfig.AutoUpdateReleaseChannel => null;
        string IIxmebexConfig.AutoUpdateUrl => null;
        bool? IIxmebexConfig.AutoUpdateCheckBuildNumberOnly => null;
        bool? IIxmebexConfig.AllowUnsecureHubConnections => null;
        string IIxmebexConfig.AutoUpdateInstalledVersions => null;
        string IIxmebexConfig.ProxyServer => null;
        string IIxmebexConfig.ProxyUser => null;
        string IIxmebexConfig.ProxyUserPassword => null;
        string IIxmebexConfig.ProxyUserDomain => null;
        string IIxmebexConfig.JamcApiKey => null;

        /// <summary>
        /// The TLS flags are public rather than explicit, but they also return null.
        /// </summary>
        public bool? AllowSSLv3 => null;
        public bool? AllowTLS10 => null;
        public bool? AllowTLS11 => null;
        public bool? AllowTLS12 => null;
        public bool? AllowTLS13 => null;

        #endregion
    }
}

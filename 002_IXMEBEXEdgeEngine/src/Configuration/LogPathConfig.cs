/*
 * Supplies an IIxmebexConfig whose only set value is the log folder passed to the constructor, and
 * every other setting reads as null. The TLS flags are public members. The rest are explicit
 * interface implementations, so they are visible only through an IIxmebexConfig reference, not on
 * a LogPathConfig variable.
 */
using System.Collections.Generic;
using IXMEBEX.Edge.Common.Models;
using NLog;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public class LogPathConfig : IIxmebexConfig
    {
        /// <summary>
        /// The folder is stored as given; null or empty is not checked and passes through to
        /// LogFolder unchanged.
        /// </summary>
        public LogPathConfig(string logFolder)
        {
            LogFolder = logFolder;
        }

        public string LogFolder { get; }
        /// <summary>
        /// The five TLS flags are public, unlike the members below, yet they return null whatever
        /// folder was given.
        /// </summary>
        public bool? AllowSSLv3 => null;
        public bool? AllowTLS10 => null;
        public bool? AllowTLS11 => null;
        public bool? AllowTLS12 => null;
        public bool? AllowTLS13 => null;

        /// <summary>
        /// These are explicit implementations, so calling them needs a cast to IIxmebexConfig, and
        /// each returns null.
        /// </summary>
        string IIxmebexConfig.ForceServer => null;
        string IIxmebexConfig.Server => null;
        IxmebexHubConnection.TransportMethod? IIxmebexConfig.Transport => null;

        bool? IIxmebexConfig.AllowUnsecureHubConnections => null;

        IEnumerable<string> IIxmebexConfig.ForceScanRange => null;

        int? IIxmebexConfig.SnmpTimeout => null;
        int? IIxmebexConfig.SnmpRetries => null;
        int? IIxmebexConfig.DnsTimeout => null;
        int? IIxmebexConfig.HubConnectionTimeout => null;
        int? IIxmebexConfig.DisconnectedDeviceGracePeriod => null;

        string IIxmebexConfig.RegistrationServer => null;
        int? IIxmebexConfig.RegistryInterval => null;
        string IIxmebexConfig.RegistryPendingActions => null;

        string IIxmebexConfig.EdgeId => null;
        string IIxmebexConfig.Pin => null;
        string IIxmebexConfig.SharedKey => null;

        int? IIxmebexConfig.SnmpMaxConcurrent => null;
        int? IIxmebexConfig.SnmpMaxPerTarget => null;

        bool? IIxmebexConfig.Trace => null;
        bool? IIxmebexConfig.Debug => null;
        /// <summary>
        /// NLog's LogLevel is a reference type, so null here is a null object rather than an empty
        /// nullable.
        /// </summary>
        LogLevel IIxmebexConfig.SnmpLogLevel => null;
        int? IIxmebexConfig.LogStatsInterval => null;
        int? IIxmebexConfig.MaxArchivedLogs => null;
        bool? IIxmebexConfig.MemoryLogging => null;

        string IIxmebexConfig.LocalWebPort => null;
        string IIxmebexConfig.Seed => null;

        ReleaseChannel? IIxmebexConfig.AutoUpdateReleaseChannel => null;
        string IIxmebexConfig.AutoUpdateUrl => null;
        bool? IIxmebexConfig.AutoUpdateCheckBuildNumberOnly => null;
        string IIxmebexConfig.AutoUpdateInstalledVersions => null;

        string IIxmebexConfig.ProxyServer => null;
        string IIxmebexConfig.ProxyUser => null;
        string IIxmebexConfig.ProxyUserPassword => null;
        string IIxmebexConfig.ProxyUserDomain => null;

        string IIxmebexConfig.JamcApiKey => null;

        int? IIxmebexConfig.ServerPingInterval => null;

        int? IIxmebexConfig.MaxScansInProgress => null;

    }
}

/*
 * Holds the engine's settings as plain get/set properties behind IIxmebexConfig, with no defaults
 * or validation. Every value-type setting is declared nullable and the rest are reference types,
 * so any property can be null, and an unset setting can be told apart from zero or false. Humanize
 * renders an instance as text, and it leaves out the null properties.
 */
using System.Collections.Generic;
using IXMEBEX.Edge.Common.Models;
using NLog;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public class IxmebexConfig : IIxmebexConfig
    {
        /// <summary>
        /// Assigns nothing, so a new instance has every property null until it is set.
        /// </summary>
        public IxmebexConfig()
        {
        }

        public string RegistrationServer { get; set; }
        public int? RegistryInterval { get; set; }
        public string RegistryPendingActions { get; set; }
        public string EdgeId { get; set; }
        public string Pin { get; set; }
        /// <summary>
        /// Humanize replaces this value with its PartlyCensor form in the text it returns.
        /// </summary>
        public string SharedKey { get; set; }
        public int? SnmpMaxConcurrent { get; set; }
        public int? SnmpMaxPerTarget { get; set; }
        public bool? Trace { get; set; }
        public bool? Debug { get; set; }
        /// <summary>
        /// NLog's LogLevel is a class, so this is null when unset; Humanize writes it as the
        /// level's Name string through its own converter.
        /// </summary>
        public LogLevel SnmpLogLevel { get; set; }
        public string LogFolder { get; set; }
        public int? LogStatsInterval { get; set; }
        public int? MaxArchivedLogs { get; set; }
        public bool? MemoryLogging { get; set; }
        public string LocalWebPort { get; set; }
        public string Seed { get; set; }
        public ReleaseChannel? AutoUpdateReleaseChannel { get; set; }
        public string AutoUpdateUrl { get; set; }
        public bool? AutoUpdateCheckBuildNumberOnly { get; set; }
        public bool? AllowUnsecureHubConnections { get; set; }
        public string AutoUpdateInstalledVersions { get; set; }
        public string ProxyServer { get; set; }
        public string ProxyUser { get; set; }
        public string ProxyUserPassword { get; set; }
        public string ProxyUserDomain { get; set; }
        public string Server { get; set; }
        public string ForceServer { get; set; }
        public IxmebexHubConnection.TransportMethod? Transport { get; set; }
        public IEnumerable<string> ForceScanRange { get; set; }
        public int? SnmpTimeout { get; set; }
        public int? SnmpRetries { get; set; }
        public int? DnsTimeout { get; set; }
        public int? HubConnectionTimeout { get; set; }
        public int? DisconnectedDeviceGracePeriod { get; set; }
        public string JamcApiKey { get; set; }
        public int? ServerPingInterval { get; set; }
        public bool? AllowSSLv3 { get; set; }
        public bool? AllowTLS10 { get; set; }
        public bool? AllowTLS11 { get; set; }
        public bool? AllowTLS12 { get; set; }
        public bool? AllowTLS13 { get; set; }
        public int? MaxScansInProgress { get; set; }
    }
}

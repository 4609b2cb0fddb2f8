using IXMEBEX.Edge.Common.Models;
using NLog;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public interface IIxmebexConfig
    {
        string ForceServer { get; }

        string Server { get; }

        IxmebexHubConnection.TransportMethod? Transport { get; }

        bool? AllowUnsecureHubConnections { get; }

        IEnumerable<string> ForceScanRange { get; }

        int? SnmpTimeout { get; }

        int? SnmpRetries { get; }

        int? DnsTimeout { get; }

        int? HubConnectionTimeout { get; }

        int? DisconnectedDeviceGracePeriod { get; }

        string RegistrationServer { get; }

        int? RegistryInterval { get; }

        string RegistryPendingActions { get; }

        string EdgeId { get; }

        string Pin { get; }

        string SharedKey { get; }

        int? SnmpMaxConcurrent { get; }

        int? SnmpMaxPerTarget { get; }

        bool? Trace { get; }

        bool? Debug { get; }

        LogLevel SnmpLogLevel { get; }

        string LogFolder { get; }

        int? LogStatsInterval { get; }

        int? MaxArchivedLogs { get; }

        bool? MemoryLogging { get; }

        string LocalWebPort { get; }

        string Seed { get; }

        ReleaseChannel? AutoUpdateReleaseChannel { get; }

        string AutoUpdateUrl { get; }

        bool? AutoUpdateCheckBuildNumberOnly { get; }

        string AutoUpdateInstalledVersions { get; }

        string ProxyServer { get; }

        string ProxyUser { get; }

        string ProxyUserPassword { get; }

        string ProxyUserDomain { get; }

        string JamcApiKey { get; }

        int? ServerPingInterval { get; }

        bool? AllowSSLv3 { get; }

        bool? AllowTLS10 { get; }

        bool? AllowTLS11 { get; }

        bool? AllowTLS12 { get; }

        bool? AllowTLS13 { get; }

        int? MaxScansInProgress { get; }
    }
}

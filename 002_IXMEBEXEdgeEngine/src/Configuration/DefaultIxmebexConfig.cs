/*
 * Supplies the built-in fallback value for each IIxmebexConfig setting. Most values are static
 * properties that explicit interface implementations forward to, widening int and bool to their
 * nullable forms. A few instance members return null, so those settings stay unset here. The
 * static constructor fills the shared Default instance and the two values that depend on the
 * environment. EffectiveIxmebexConfig takes the first source that has a value, so these defaults
 * act only as fallbacks when this object comes after the other sources.
 */
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using System;
using System.Collections.Generic;
using System.Security;
using System.Security.Cryptography;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public class DefaultIxmebexConfig : IIxmebexConfig
    {
        public DefaultIxmebexConfig()
        {
        }

        static DefaultIxmebexConfig()
        {
            Default = new DefaultIxmebexConfig();

            RegistrationServer = typeof(DefaultIxmebexConfig).Assembly.GetName().Version.Major == 0
                ? "reg.dev2.registry.example" : "reg.registry.example";

            // We need to disable TLS 1.3 by default due to minor compatibility  
            AllowTLS13 = CommonHostPlatform.MonoRuntime != null ? (bool?)null : false;
        }

        /// <summary>
        /// Get-only, so it is assigned only by the static constructor, and every read returns the
        /// same instance.
        /// </summary>
        public static DefaultIxmebexConfig Default
        {
            get;
        }

        public static IxmebexHubConnection.TransportMethod Transport => IXMEBEX.Edge.Engine.IxmebexHubConnection.TransportMethod.Auto;

        public static int SnmpMaxConcurrent => 100;
        public static int SnmpMaxPerTarget => 1;

        public static int SnmpTimeout => 10_000;
        public static int SnmpRetries => 2;

        public static int DnsTimeout => 10_000;

        /// <summary>
        /// Evaluates to 600,000.
        /// </summary>
        public static int DisconnectedDeviceGracePeriod => 10 * 60 * 1000;

        public static int HubConnectionTimeout => 30_000;

        public static bool Trace => false;
        public static bool Debug => false;
        public static LogLevel SnmpLogLevel => LogLevel.Off;

        /// <summary>
        /// Exposed as LogFolder. EffectiveIxmebexConfig skips empty strings, so this default never
        /// supplies a log folder there.
        /// </summary>
        public static string LogPath => string.Empty;
        public static int LogStatsInterval => 300;
        /// <summary>
        /// Instance members like this one implement the interface directly and have no static
        /// counterpart.
        /// </summary>
        public int? MaxArchivedLogs => 30;
        public bool? MemoryLogging => null;

        /// <summary>
        /// The non-empty string "off" counts as a real value, so it wins over any source placed
        /// after this one.
        /// </summary>
        public static string LocalWebPort => "off";

        // Not supported when edge ID is unknown. Neither by repsonse nor by config.  
        public string Seed => null;

        public static ReleaseChannel AutoUpdateReleaseChannel => ReleaseChannel.Release;

        public static string AutoUpdateUrl => "https://updates.example/ixmebex-pulse/latest.json";
        public static bool AutoUpdateCheckBuildNumberOnly => false;

        public static bool AllowUnsecureHubConnections => false;

        public string AutoUpdateInstalledVersions => null;

        public static string ProxyServer => null;
        public static string ProxyUser => null;
        public static string ProxyUserPassword => null;
        public static string ProxyUserDomain => null;

        public static string RegistrationServer { get; }

        public static string JamcApiKey => null;

        public static int ServerPingInterval => 45;
        /// <summary>
        /// The static property and the interface member can share a name only because the interface
        /// member is implemented explicitly. The int widens to int?, so in EffectiveIxmebexConfig
        /// it always counts as set.
        /// </summary>
        int? IIxmebexConfig.ServerPingInterval => ServerPingInterval;
        string IIxmebexConfig.RegistrationServer => RegistrationServer;

        public static int RegistryInterval => 30;
        int? IIxmebexConfig.RegistryInterval => RegistryInterval;

        public string RegistryPendingActions => null;

        /// <summary>
        /// Identity values have no default. Null here means EffectiveIxmebexConfig must find them
        /// in another source or return null.
        /// </summary>
        public string EdgeId => null;
        public string Pin => null;
        public string SharedKey => null;

        int? IIxmebexConfig.SnmpMaxConcurrent => SnmpMaxConcurrent;
        int? IIxmebexConfig.SnmpMaxPerTarget => SnmpMaxPerTarget;

        public string ForceServer => null;
        public string Server => null;

        IxmebexHubConnection.TransportMethod? IIxmebexConfig.Transport => DefaultIxmebexConfig.Transport;
        public IEnumerable<string> ForceScanRange => null;
        int? IIxmebexConfig.SnmpTimeout => DefaultIxmebexConfig.SnmpTimeout;

        int? IIxmebexConfig.SnmpRetries => DefaultIxmebexConfig.SnmpRetries;
        int? IIxmebexConfig.DnsTimeout => DefaultIxmebexConfig.DnsTimeout;
        int? IIxmebexConfig.HubConnectionTimeout => DefaultIxmebexConfig.HubConnectionTimeout;

        int? IIxmebexConfig.DisconnectedDeviceGracePeriod => DefaultIxmebexConfig.DisconnectedDeviceGracePeriod;

        bool? IIxmebexConfig.Trace => DefaultIxmebexConfig.Trace;
        bool? IIxmebexConfig.Debug => DefaultIxmebexConfig.Debug;
        LogLevel IIxmebexConfig.SnmpLogLevel => DefaultIxmebexConfig.SnmpLogLevel;

        /// <summary>
        /// The interface name LogFolder maps to the static LogPath.
        /// </summary>
        string IIxmebexConfig.LogFolder => DefaultIxmebexConfig.LogPath;
        int? IIxmebexConfig.LogStatsInterval => DefaultIxmebexConfig.LogStatsInterval;
        string IIxmebexConfig.LocalWebPort => DefaultIxmebexConfig.LocalWebPort;

        ReleaseChannel? IIxmebexConfig.AutoUpdateReleaseChannel => DefaultIxmebexConfig.AutoUpdateReleaseChannel;
        string IIxmebexConfig.AutoUpdateUrl => DefaultIxmebexConfig.AutoUpdateUrl;
        bool? IIxmebexConfig.AutoUpdateCheckBuildNumberOnly => DefaultIxmebexConfig.AutoUpdateCheckBuildNumberOnly;

        bool? IIxmebexConfig.AllowUnsecureHubConnections => DefaultIxmebexConfig.AllowUnsecureHubConnections;

        string IIxmebexConfig.ProxyServer => DefaultIxmebexConfig.ProxyServer;
        string IIxmebexConfig.ProxyUser => DefaultIxmebexConfig.ProxyUser;
        string IIxmebexConfig.ProxyUserPassword => DefaultIxmebexConfig.ProxyUserPassword;
        string IIxmebexConfig.ProxyUserDomain => DefaultIxmebexConfig.ProxyUserDomain;

        string IIxmebexConfig.JamcApiKey => DefaultIxmebexConfig.JamcApiKey;

        public static bool? AllowSSLv3 => false; // it got disabled a long time ago due to POODLE
        /// <summary>
        /// Each TLS flag has three states: true enables the protocol, false disables it, and null
        /// leaves it unset, so EffectiveIxmebexConfig looks at other sources and may return null.
        /// </summary>
        public static bool? AllowTLS10 => null;
        public static bool? AllowTLS11 => null; 
        public static bool? AllowTLS12 => true;

        /// <summary>
        /// Get-only; the static constructor fixes its value according to the runtime.
        /// </summary>
        public static bool? AllowTLS13 { get; }
        bool? IIxmebexConfig.AllowSSLv3 => DefaultIxmebexConfig.AllowSSLv3;
        bool? IIxmebexConfig.AllowTLS10 => DefaultIxmebexConfig.AllowTLS10;
        bool? IIxmebexConfig.AllowTLS11 => DefaultIxmebexConfig.AllowTLS11;
        bool? IIxmebexConfig.AllowTLS12 => DefaultIxmebexConfig.AllowTLS12;
        bool? IIxmebexConfig.AllowTLS13 => DefaultIxmebexConfig.AllowTLS13;

        /// <summary>
        /// This is also an instance member, so it has no static form for direct access.
        /// </summary>
        public int? MaxScansInProgress => 200;
    }
}

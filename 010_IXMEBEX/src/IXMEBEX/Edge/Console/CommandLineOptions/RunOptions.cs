/*
 * Options for the run verb, which drives the engine directly from the command line. Each option
 * fills IIxmebexConfig through the members with matching names. Where the interface needs a type
 * the parser can't supply, an explicit implementation converts the value: strings become enums or
 * an NLog LogLevel, and switches become bool? through ToNullableBool. Members with no command-line
 * option return null, and MaxArchivedLogs comes from the base class.
 */
using CommandLine;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using static IXMEBEX.Edge.Engine.IxmebexHubConnection;
using NLog;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("run", HelpText = "Run engine. This will not work properly when run concurrently with the service.")]
    public class RunOptions : BaseCommandLineOptions, IIxmebexConfig, IValidateEnvironment
    {
        [Option('s', "force-server",
            HelpText = "Server hub to connect to. Overrides server automatically provided by IXMEBEX Registry service.")]
        public string ForceServer { get; set; }

        [Option("transport", HelpText = "Force transport method for communications, one of: Auto, WebSocket, LongPolling, ServerSentEvents")]
        public string Transport { get; set; }

        /// <summary>
        /// Explicit so the public string property can keep the interface's name. Unknown transport
        /// text becomes null rather than an error.
        /// </summary>
        TransportMethod? IIxmebexConfig.Transport => ToNullableEnum<TransportMethod>(Transport);

        [Option("force-ranges",
            HelpText = "Force scan range(s) (one or more: ip, range or subnet, separated by spaces)")]
        public IEnumerable<string> ForceScanRange { get; set; }

        /// <summary>
        /// Nullable ints distinguish "not given" (null) from an explicit 0.
        /// </summary>
        [Option("snmp-timeout", HelpText = "SNMP Request Timeout (milliseconds)")]
        public int? SnmpTimeout { get; set; }

        [Option("snmp-retries", HelpText = "Number of SNMP retries after timeout")]
        public int? SnmpRetries { get; set; }

        [Option("dns-timeout", HelpText = "DNS Timeout (milliseconds)")]
        public int? DnsTimeout { get; set; }

        [Option('t', "hub-connection-timeout", HelpText = "Hub Connection Timeout (milliseconds)")]
        public int? HubConnectionTimeout { get; set; }

        [Option("registration-server", HelpText = "DNS Registration Domain")]
        public string RegistrationServer { get; set; }

        [Option("registration-interval", HelpText = "DNS Registration interval, in minutes")]
        public int? RegistryInterval { get; set; }

        [Option("disconnected-device-grace-period", HelpText = "The amount of time in milliseconds a device can be off line before being removed.")]
        public int? DisconnectedDeviceGracePeriod { get; set; }

        [Option("snmp-max-concurrent", HelpText = "Maximum concurrent SNMP request limit")]
        public int? SnmpMaxConcurrent { get; set; }

        [Option("snmp-max-per-target", HelpText = "Maximum concurrent SNMP request limit")]
        public int? SnmpMaxPerTarget { get; set; }

        [Option("snmp-log-level", HelpText = "SNMP-specific log level. One of: Off, Debug, Info. If enabled, logs to {date}.snmp.log")]
        public string SnmpLogLevel { get; set; }

        /// <summary>
        /// The conversion happens in LoggingHelpers.ParseLogLevel each time the interface member is
        /// read.
        /// </summary>
        LogLevel IIxmebexConfig.SnmpLogLevel => LoggingHelpers.ParseLogLevel(SnmpLogLevel);

        [Option("logs",
            HelpText = "Path to store log files. A file with the current date will be created in this location.")]
        public string LogFolder { get; set; }

        [Option("log-stats-interval", HelpText = "Interval to log stats for, in seconds. 0 to disable.")]
        public int? LogStatsInterval { get; set; }

        /// <summary>
        /// Declared as bool?, so it maps directly to the interface, with no ToNullableBool step.
        /// </summary>
        [Option("memory-logging", HelpText = "Enable memory logging.")]
        public bool? MemoryLogging { get; set; }

        /// <summary>
        /// Kept as a string because, besides a port number, it also accepts the words auto and off.
        /// </summary>
        [Option("local-web-port", HelpText = "Port local web server should run on. Set to 'auto' to automatically pick, or 'off' to disable.")]
        public string LocalWebPort { get; set; }

        [Option("auto-update-release-channel",
            HelpText = "Specify auto-update release channel. One of: GA, Beta, Dev")]
        public string AutoUpdateReleaseChannel { get; set; }

        /// <summary>
        /// Same case-insensitive parse as the other verbs; unrecognized text gives null.
        /// </summary>
        ReleaseChannel? IIxmebexConfig.AutoUpdateReleaseChannel => ToNullableEnum<ReleaseChannel>(AutoUpdateReleaseChannel);

        [Option("auto-update-check-build-number-only", Hidden = true, HelpText = "(INTERNAL) Considers only the build (last digit) of version numbers when evaluating auto-update (eg 1.0.0.4000 is considered newer than 1.0.1.3999) to aid in integration testing.")]
        public bool AutoUpdateCheckBuildNumberOnly { get; set; }

        [Option("allow-unsecure-hub-connections", Hidden = true, HelpText = "(INTERNAL) Allow non-TLS connections to the server. This is a massively insecure thing to do.")]
        public bool AllowUnsecureHubConnections { get; set; }

        [Option("max-scans-in-progress", HelpText = "Maximum number of scans that can be in progress at any given time.")]
        public int? MaxScansInProgress { get; set; }

        #region IIxmebexConfig Members

        /// <summary>
        /// Each switch left off reaches the interface as null, not false, so only true is ever
        /// reported.
        /// </summary>
        bool? IIxmebexConfig.Trace => ToNullableBool(Trace);
        bool? IIxmebexConfig.Debug => ToNullableBool(Debug);
        bool? IIxmebexConfig.AutoUpdateCheckBuildNumberOnly => ToNullableBool(AutoUpdateCheckBuildNumberOnly);
        bool? IIxmebexConfig.AllowUnsecureHubConnections => ToNullableBool(AllowUnsecureHubConnections);

        /// <summary>
        /// These settings have no command-line option on this verb and always read as null.
        /// </summary>
        public string EdgeId => null;
        public string Pin => null;
        public string SharedKey => null;
        public string Server => null;
        public string Seed => null;
        public string AutoUpdateUrl => null;
        public string AutoUpdateInstalledVersions => null;
        public string ProxyServer => null;
        public string ProxyUser => null;
        public string ProxyUserPassword => null;
        public string ProxyUserDomain => null;
        public string RegistryPendingActions => null;

        public string JamcApiKey => null;

        public int? ServerPingInterval => null;
        public bool? AllowSSLv3 => null;
        public bool? AllowTLS10 => null;
        public bool? AllowTLS11 => null;
        public bool? AllowTLS12 => null;
        public bool? AllowTLS13 => null;

        #endregion
    }
}

/*
 * Defines the options for the auto-update verb, parsed from the command line, and presents them
 * through IIxmebexConfig. The release channel is read as raw text and converted to the enum only
 * when AutoUpdateReleaseChannel is read. Of the configuration members listed here, only
 * AutoUpdateReleaseChannel can carry a value; every other one returns null. The Trace, Debug and
 * MaxArchivedLogs values set on the base class are therefore not visible through the interface.
 */
using System;
using System.Collections.Generic;
using CommandLine;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using static IXMEBEX.Edge.Engine.IxmebexHubConnection;
using NLog;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("auto-update", HelpText = "Manual trigger for auto-update process. This will not work properly when run concurrently with the service.")]
    public class AutoUpdateOptions : BaseCommandLineOptions, IIxmebexConfig
    {
        [Option("check-only",
            HelpText = "Check for updates but don't install")]
        public bool CheckOnly { get; set; }

        [Option("skip-validation", Hidden = true, HelpText = "(INTERNAL) Ignore result of validation checks. This may result in an a failed update, or at worse, an unusable installation.")]
        public bool SkipValidation { get; set; }

        [Option("force-update-url", Hidden = true, HelpText = "(INTERNAL) Force to download and install specific installer from this URL")]
        public string ForceUpdateUrl { get; set; }

        /// <summary>
        /// The parser still writes this string; Obsolete only raises a compiler warning where code
        /// refers to it directly.
        /// </summary>
        [Obsolete("Do not reference this property in code directly: Use AutoUpdateReleaseChannel instead.")]
        [Option("release-channel",
            HelpText = "Specify release channel. One of: GA, Beta, Dev")]
        public string _autoUpdateReleaseChannel { get; set; }

        /// <summary>
        /// Parses case-insensitively, so "beta" and "Beta" give the same channel. Null or text that
        /// matches no name yields null, while numeric text such as "7" parses even if no member has
        /// that value.
        /// </summary>
        public ReleaseChannel? AutoUpdateReleaseChannel => ToNullableEnum<ReleaseChannel>(_autoUpdateReleaseChannel);

        #region IIxmebexConfig Members

        public string EdgeId => null;
        public string Pin => null;
        public string SharedKey => null;
        public string Seed => null;
        public string AutoUpdateUrl => null;
        public string AutoUpdateInstalledVersions => null;
        public string ProxyServer => null;
        public string ProxyUser => null;
        public string ProxyUserPassword => null;
        public string ProxyUserDomain => null;

        public string JamcApiKey => null;

        public int? ServerPingInterval => null;
        public string ForceServer => null;
        public string Server => null;
        public TransportMethod? Transport => null;
        public bool? AllowUnsecureHubConnections => null;

        public IEnumerable<string> ForceScanRange => null;
        public int? SnmpTimeout => null;
        public int? SnmpRetries => null;
        public int? DnsTimeout => null;
        
        public int? HubConnectionTimeout => null;
        public int? DisconnectedDeviceGracePeriod => null;
        public string RegistrationServer => null;
        public int? RegistryInterval => null;
        public string RegistryPendingActions => null;

        public int? SnmpMaxConcurrent => null;
        public int? SnmpMaxPerTarget => null;
        /// <summary>
        /// Explicit implementations return null even when the base-class --trace or --debug switch
        /// was given.
        /// </summary>
        bool? IIxmebexConfig.Trace => null;
        bool? IIxmebexConfig.Debug => null;
        /// <summary>
        /// LogLevel is a class, so it can be null here, unlike the nullable value types around it.
        /// </summary>
        public LogLevel SnmpLogLevel => null;

        public string LogFolder => null;

        public int? LogStatsInterval => null;
        public bool? MemoryLogging => null;

        public string LocalWebPort => null;
        /// <summary>
        /// This explicit implementation takes precedence over the public base property with the
        /// same name and type, so --max-archived-logs is not surfaced through the interface for
        /// this verb.
        /// </summary>
        int? IIxmebexConfig.MaxArchivedLogs => null;

        public bool? AutoUpdateCheckBuildNumberOnly => null;
        public bool? AllowSSLv3 => null;
        public bool? AllowTLS10 => null;
        public bool? AllowTLS11 => null;
        public bool? AllowTLS12 => null;
        public bool? AllowTLS13 => null;
        public int? MaxScansInProgress => null;

        #endregion
    }
}

/*
 * Holds the options that every verb accepts, plus helpers that turn parsed switches and strings
 * into nullable values. In these helpers, null means the option was not given.
 */
using CommandLine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using System;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    public abstract class BaseCommandLineOptions
    {
        public const bool HideInReleaseBuilds = true;

        #region Externally-exposed properties

        [Option("trace", HelpText = "Enable trace-level console output")]
        public bool Trace { get; set; }

        [Option('d', "debug", HelpText = "Enable debug-level console output")]
        public bool Debug { get; set; }

        [Option("log-file", Hidden = true, HelpText = "(INTERNAL) Log to the specified file (does not affect logging in the main config file, and this file is not rotated).")]
        public string LogFile { get; set; }

        [Option("max-archived-logs", HelpText = "Maximum number of archived log files. Default is 30.")]
        public int? MaxArchivedLogs { get; set; }

        #endregion

        /// <summary>
        /// Holds the path exactly as typed; the getter below expands it.
        /// </summary>
        private string _configfile;
       
        [Option('c', "config", HelpText = "Configuration file to use. If not specified then automatically determines best path (use 'hostinfo --show-paths' to see).")]
        public virtual string ConfigFile 
        { 
            get
            {
                // Expansion happens on every read, so a value such as "%ProgramData%\app\cfg.json"
                // resolves against the current environment. Names that are not defined are left as
                // typed.
                return _configfile == null ? null : Environment.ExpandEnvironmentVariables(_configfile);
            }
            set
            {
                _configfile = value;
            }
        }

        [Option("host-platform", Hidden = true, HelpText = "(INTERNAL) Override host platform detection")]
        public string HostPlatformOverrideString { get; set; }

        /// <summary>
        /// Reuses the case-insensitive parse; an unknown platform name gives null, as if no
        /// override had been given.
        /// </summary>
        internal HostPlatformFactory.HostPlatformType? HostPlatformOverride
            => ToNullableEnum<HostPlatformFactory.HostPlatformType>(HostPlatformOverrideString);

        internal static bool? ToNullableBool(bool value)
        {
            // False becomes null, not false, so an absent switch reads as "not specified" and the
            // interface can never receive an explicit false.
            return value ? new bool?(true) : null;
        }

        internal static T? ToNullableEnum<T>(string value) where T : struct, Enum
        {
            // Null or unmatched text makes TryParse fail, giving null. A match on the name ignores
            // case, so "windows" parses the same as "Windows".
            return Enum.TryParse<T>(value, true, out var t)
                ? new T?(t)
                : null;
        }
    }
}

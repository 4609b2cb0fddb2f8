/*
 * Options for the config verb, which shows the effective configuration. Hidden switches let
 * install steps write a template or JSON settings, read the PIN from the installer name, install
 * or start the service, and keep the stored release channel.
 */
using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("config", HelpText = "Display effective configuration")]
    public class ConfigOptions : BaseCommandLineOptions
    {
        [Option("write-template-only", Hidden = true, HelpText = "(INTERNAL) Only write the default template, without initializing any seed values.")]
        public bool WriteTemplateOnly { get; set; }

        [Option("set", Hidden = true, HelpText = "(INTERNAL) Write to the configuration file using the specified (H)JSON string")]
        public string ConfigJson { get; set; }

        /// <summary>
        /// Extracting from the installer name is described as equivalent to the set-pin verb.
        /// </summary>
        [Option("installer", Hidden = true, HelpText = "(INTERNAL) Installer executable name. If available, the the activation PIN/Server URL will be extracted (this is equivalent to the set-pin verb)")]
        public string InstallerExeName { get; set; }

        [Option("install-service", Hidden = true, HelpText = "(INTERNAL) Installs (but does not start) the service")]
        public bool InstallService { get; set; }

        [Option("start-service", Hidden = true, HelpText = "(INTERNAL) Starts the service")]
        public bool StartService { get; set; }

        /// <summary>
        /// When set, the stored channel takes precedence over the one taken from the installer
        /// filename.
        /// </summary>
        [Option("preserve-release-channel", Hidden = true, HelpText = "(INTERNAL) Indicates that the value of the auto-update release channel stored in the IXMEBEX configuration is to be preserved, irrespective of the channel derived from the installer filename.")]
        public bool PreserveReleaseChannel { get; set; }
    }
}

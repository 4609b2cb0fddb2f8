/*
 * Options for the hostinfo verb, with a switch that also lists candidate config and log paths.
 */
using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("hostinfo", HelpText = "Display host information")]
    internal class HostinfoOptions : BaseCommandLineOptions
    {
        [Option("show-paths", HelpText = "Show possible config and log file paths")]
        public bool ShowPaths { get; set; }
    }
}

using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("uninstall-service", HelpText = "Stops and uninstalls the service")]
    public class UninstallServiceOptions : ServiceOptions
    {
        [Option("remove-config", HelpText = "Also remove (archive) the configuration file")]
        public bool RemoveConfigFile { get; set; }
    }
}

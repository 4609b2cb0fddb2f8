using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("start-service", HelpText = "Starts the service")]
    public class StartServiceOptions : ServiceOptions
    {
        [Option("timeout", HelpText = "Time to wait for the service to start, in milliseconds. Default is 60000.")]
        public int? ProcessTimeout { get; set; }
    }
}

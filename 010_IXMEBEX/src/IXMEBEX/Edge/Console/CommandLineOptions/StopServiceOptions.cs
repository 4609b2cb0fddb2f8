using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("stop-service", HelpText = "Stops the service")]
    public class StopServiceOptions : ServiceOptions
    {
        [Option("timeout", HelpText = "Time to wait for the service to stop, in milliseconds. Default is 120000.")]
        public int? ProcessTimeout { get; set; }
    }
}

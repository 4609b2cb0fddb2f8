/*
 * Options for the exit-codes verb, with an optional tab-separated output file. It is one of the
 * three verbs marked with IValidateEnvironment.
 */
using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("exit-codes", HelpText = "Shows application exit codes")]
    public class DisplayExitCodes : BaseCommandLineOptions, IValidateEnvironment
    {
        [Option("output-tsv-file", HelpText = "(INTERNAL) Output in Tab-Separated Values to the specified file", Hidden = true)]
        public string OutputTabSeparatedFile { get; set; }
    }
}

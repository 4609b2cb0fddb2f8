/*
 * Options for the set-pin verb; the value is a required positional argument, not a named option.
 */
using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{

    [Verb("set-pin", HelpText = "Sets the activation PIN and/or server URL and exits. This will not work properly when run concurrently with the service.")]
    public class SetPinOptions : BaseCommandLineOptions
    {
        /// <summary>
        /// Value(0) binds the first positional token; this is required, so parsing fails without
        /// it.
        /// </summary>
        [Value(0, HelpText = "Activation PIN/Server URL (eg: sample.serverurl.com! SAMPLEPIN1234)", Required = true)]
        public string ActivationPin { get; set; }
    }
}

/*
 * Options for importing proxy settings from the Windows registry; the decryption key is a required
 * argument.
 */
using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("import-proxy-ice", HelpText = "Retrieves ICE proxy config settings from the Windows registry.")]
    public class ImportIceProxyConfigOptions : BaseCommandLineOptions
    {
        [Option("key", HelpText = "The key used to decrypt proxy values", Required = true)]
        public string Key { get; set; }
    }
}

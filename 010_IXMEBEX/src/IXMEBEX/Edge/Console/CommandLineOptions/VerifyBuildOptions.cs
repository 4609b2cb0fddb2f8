using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("verify-build", HelpText = "Reports the obfuscation status of the loaded assemblies (build verification)")]
    public class VerifyBuildOptions : BaseCommandLineOptions, IValidateEnvironment
    {
    }
}

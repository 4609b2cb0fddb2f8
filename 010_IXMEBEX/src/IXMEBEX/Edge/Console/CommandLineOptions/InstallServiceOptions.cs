/*
 * Install-service verb; it adds only the service base class and the environment-check marker.
 */
using CommandLine;

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    [Verb("install-service", HelpText = "Installs and starts the service")]
    public class InstallServiceOptions : ServiceOptions, IValidateEnvironment
    {
    }
}

/*
 * Abstract base for verbs that manage the service; it adds no options.
 */
namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    public abstract class ServiceOptions : BaseCommandLineOptions
    {
    }
}

namespace IXMEBEX.Edge.Console.CommandLineOptions
{
    /// <summary>Marks a verb that needs the collection libraries to load before it runs.</summary>
    public interface IValidateEnvironment
    {
    }
}

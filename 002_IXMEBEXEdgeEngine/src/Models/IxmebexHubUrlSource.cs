namespace IXMEBEX.Edge.Engine.Models
{
    public enum IxmebexHubUrlSource
    {
        ForceServerConfigUrl = 0,
        RegistryActivationUrl = 1,
        RegistryHubUrl = 2,
        LastKnownUrl = 3,
    }
}

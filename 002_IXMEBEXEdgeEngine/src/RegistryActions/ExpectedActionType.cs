namespace IXMEBEX.Edge.Engine.RegistryActions
{
    public enum ExpectedActionType
    {
        Restart = 0,
        FactoryReset = 1,
    }
}

namespace IXMEBEX.Edge.Engine.RegistryActions
{
    public enum ExpectedActionStatus
    {
        Pending = 0,
        Acknowledged = 1,
        Completed = 2,
        Error = 3,
        RestartPending = 4,
        InProgress = 5,
    }
}

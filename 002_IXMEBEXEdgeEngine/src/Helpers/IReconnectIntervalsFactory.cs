namespace IXMEBEX.Edge.Engine.Helpers
{
    public interface IReconnectIntervalsFactory
    {
        IReconnectIntervals Create();
    }
}

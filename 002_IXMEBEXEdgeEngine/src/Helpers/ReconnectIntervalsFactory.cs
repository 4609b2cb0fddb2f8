/*
 * Each Create call returns a new ReconnectIntervals built with a null argument.
 */
namespace IXMEBEX.Edge.Engine.Helpers
{
    public class ReconnectIntervalsFactory : IReconnectIntervalsFactory
    {
        public IReconnectIntervals Create()
        {
            return new ReconnectIntervals(null);
        }
    }
}

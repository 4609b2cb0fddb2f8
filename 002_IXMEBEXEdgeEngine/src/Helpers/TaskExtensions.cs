/*
 * Provides a way to clear an AsyncAutoResetEvent without ever blocking the caller.
 */
using System.Threading;
using System.Threading.Tasks;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class TaskExtensions
    {
        private static readonly CancellationToken CanceledToken = new CancellationToken(true);

        public static async Task Reset(this AsyncAutoResetEvent resetEvent)
        {
            try
            {
                // Waiting with an already-canceled token never blocks. Either the wait completes
                // at once, or the resulting TaskCanceledException is swallowed.
                await resetEvent.WaitAsync(CanceledToken).ConfigureAwait(false);
            }
            catch (TaskCanceledException)
            {
            }
        }
    }
}

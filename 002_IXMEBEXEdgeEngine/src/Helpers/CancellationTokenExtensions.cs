using System.Threading;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class CancellationTokenExtensions
    {
        /// <summary>A task that is cancelled when <paramref name="token"/> is; dispose it to let go of the registration.</summary>
        public static CancellationTokenTaskSource<object> ToCancellationTokenTaskSource(this CancellationToken token)
            => new CancellationTokenTaskSource<object>(token);
    }
}

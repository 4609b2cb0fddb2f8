using System;
using System.Threading;
using System.Threading.Tasks;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <summary>
    /// Starts an <see cref="AsyncWaiterBuilder"/> from any two of the things it can wait for: <c>a.Or(b).WaitAsync()</c>
    /// </summary>
    public static class AsyncWaiterExtensions
    {
        public static AsyncWaiterBuilder Or(this Task first, object second) => Or(new AsyncWaiterBuilder(first), second);

        public static AsyncWaiterBuilder Or(this TimeSpan first, object second) => Or(new AsyncWaiterBuilder(first), second);

        public static AsyncWaiterBuilder Or(this CancellationToken first, object second) => Or(new AsyncWaiterBuilder(first), second);

        public static AsyncWaiterBuilder Or(this AsyncAutoResetEvent first, object second) => Or(new AsyncWaiterBuilder(first), second);

        public static AsyncWaiterBuilder Or(this AsyncManualResetEvent first, object second) => Or(new AsyncWaiterBuilder(first), second);

        private static AsyncWaiterBuilder Or(AsyncWaiterBuilder builder, object wait)
        {
            switch (wait)
            {
                case Task task: return builder.Or(task);
                case TimeSpan time: return builder.Or(time);
                case CancellationToken token: return builder.Or(token);
                case AsyncAutoResetEvent autoResetEvent: return builder.Or(autoResetEvent);
                case AsyncManualResetEvent manualResetEvent: return builder.Or(manualResetEvent);
                default: throw new InvalidOperationException($"Unsupported type in AsyncWaiter: {wait?.GetType()}");
            }
        }
    }
}

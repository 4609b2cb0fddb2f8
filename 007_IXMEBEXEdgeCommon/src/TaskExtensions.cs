/*
 * Bounds how long code waits for a task, either asynchronously by racing it against a delay or by
 * blocking the caller on a token that a timer cancels, and completes a TaskCompletionSource from a
 * callback. The async WithTimeout overloads give up without stopping the inner task. The
 * WaitSynchronously overloads unwrap AggregateException so callers see the task's own exception,
 * and turn an expired timer into an OperationCanceledException carrying a message. The int and
 * message-less overloads all funnel into the TimeSpan-and-message versions, so timeout handling is
 * changed there.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Common
{
    public static class TaskExtensions
    {
        /// <summary>
        /// Returns true only when the value was computed and this call completed the source. If
        /// valueFunc throws, the source is faulted with that exception instead. False also comes
        /// back when the source was already completed.
        /// </summary>
        public static bool TrySet<T>(this TaskCompletionSource<T> taskCompletionSource, Func<T> valueFunc)
        {
            try
            {
                return taskCompletionSource.TrySetResult(valueFunc());
            }
            catch (Exception exception)
            {
                taskCompletionSource.TrySetException(exception);
                return false;
            }
        }

        /// <summary>
        /// Forcibly times-out a task if it doesn't complete in the given timespan.
        /// Does not impact the inner task!
        /// </summary>
        /// <param name="inner">Task to wait for.</param>
        /// <param name="timeout">Time to wait before timing out.</param>
        /// <param name="cancellationToken">Cancels timer</param>
        /// <exception cref="TaskCanceledException">If timeout occurs</exception>
        public static async Task WithTimeout(this Task inner, TimeSpan timeout, CancellationToken cancellationToken = default)
        {
            // Whichever task finishes first wins, and awaiting inner again surfaces its own
            // exception or cancellation. Cancelling the token also ends the delay task, so that
            // case throws the same timeout exception as an expired timer.
            if (await Task.WhenAny(inner, Task.Delay(timeout, cancellationToken)).ConfigureAwait(false) == inner)
                await inner.ConfigureAwait(false);
            else
                throw new TaskCanceledException($"Timeout after {timeout}");
        }

        /// <summary>
        /// Forcibly times-out a task if it doesn't complete in the given timespan.
        /// Does not impact the inner task!
        /// </summary>
        /// <param name="inner">Task to wait for.</param>
        /// <param name="timeout">Time to wait before timing out.</param>
        /// <param name="cancellationToken">Cancels timer</param>
        /// <exception cref="TaskCanceledException">If timeout occurs</exception>
        public static async Task<T> WithTimeout<T>(this Task<T> inner, TimeSpan timeout, CancellationToken cancellationToken = default)
        {
            if (await Task.WhenAny(inner, Task.Delay(timeout, cancellationToken)).ConfigureAwait(false) == inner)
                return await inner.ConfigureAwait(false);

            throw new TaskCanceledException($"Timeout after {timeout}");
        }

        public static TResult WaitSynchronously<TResult>(this Task<TResult> task, TimeSpan timeout, string timeoutMessage)
        {
            try
            {
                // The source cancels its own token once the timeout elapses, which makes Wait
                // throw OperationCanceledException; disposing it stops the timer when the task
                // finishes first.
                using (var cancellationTokenSource = new CancellationTokenSource(timeout))
                {
                    task.Wait(cancellationTokenSource.Token);
                    // The task has already finished here, so GetResult returns at once without
                    // blocking.
                    return task.GetAwaiter().GetResult();
                }
            }
            catch (OperationCanceledException)
            {
                throw new OperationCanceledException(timeoutMessage);
            }
            catch (AggregateException aggregateException)
            {
                // Wait reports a faulted or cancelled task as an AggregateException; rethrowing
                // the inner exception gives callers the original type, for example
                // TaskCanceledException.
                throw aggregateException.InnerException;
            }
        }

        public static T WaitSynchronously<T>(this Task<T> task, TimeSpan timeout)
        {
            return task.WaitSynchronously(timeout, $"Timeout after {timeout}");
        }

        public static T WaitSynchronously<T>(this Task<T> task, int timeoutMilliseconds)
        {
            return task.WaitSynchronously(timeoutMilliseconds.Milliseconds());
        }

        public static void WaitSynchronously(this Task task, TimeSpan timeout, string timeoutMessage)
        {
            try
            {
                using (var cancellationTokenSource = new CancellationTokenSource(timeout))
                {
                    task.Wait(cancellationTokenSource.Token);
                }
            }
            catch (OperationCanceledException)
            {
                throw new OperationCanceledException(timeoutMessage);
            }
            catch (AggregateException aggregateException)
            {
                throw aggregateException.InnerException;
            }
        }

        public static void WaitSynchronously(this Task task, TimeSpan timeout)
        {
            task.WaitSynchronously(timeout, $"Timeout after {timeout}");
        }

        public static void WaitSynchronously(this Task task, int timeoutMilliseconds)
        {
            task.WaitSynchronously(timeoutMilliseconds.Milliseconds());
        }
    }
}

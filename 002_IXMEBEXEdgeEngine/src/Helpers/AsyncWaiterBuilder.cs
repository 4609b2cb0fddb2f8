/*
 * Races a mixed set of wait sources (tasks, cancellation tokens, timeouts and async auto- or
 * manual-reset events) and returns the source that finished first. The Or overloads append to one
 * shared object list and return the builder, so calls can be chained. WaitAsync hands the builder
 * to an AsyncWaiter, which turns each source into a task in GetTasks and awaits the first one with
 * Task.WhenAny. It then cancels its own token and disposes the helper objects, so waits that lost
 * the race are released.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public sealed class AsyncWaiterBuilder
    {
        /// <summary>
        /// Holds sources in the order added; null entries are skipped while waiting, and the type
        /// of each entry is checked only then.
        /// </summary>
        private List<object> _waits {get;} = new List<object>();

        public AsyncWaiterBuilder(params Task[] tasks)
        {
            Or(tasks);
        }

        public AsyncWaiterBuilder(CancellationToken token)
        {
            Or(token);
        }

        public AsyncWaiterBuilder(TimeSpan timeout)
        {
            Or(timeout);
        }

        public AsyncWaiterBuilder(AsyncAutoResetEvent autoResetEvent)
        {
            Or(autoResetEvent);
        }

        public AsyncWaiterBuilder(AsyncManualResetEvent manualResetEvent)
        {
            Or(manualResetEvent);
        }

        /// <summary>
        /// With nothing added, WaitAsync returns null straight away.
        /// </summary>
        public AsyncWaiterBuilder() { }

        /// <summary>
        /// Used to expose the waits managed in this builder.
        /// </summary>
        public IReadOnlyList<object> Waits => _waits;

        /// <summary>
        /// Each call builds fresh tasks for the events and timeouts, so one builder can be awaited
        /// more than once.
        /// </summary>
        public Task<object> WaitAsync() => new AsyncWaiter(this).WaitAsync();

        public AsyncWaiterBuilder Or(Task task)
        {
            _waits.Add(task);
            return this;
        }

        public AsyncWaiterBuilder Or(IEnumerable<Task> tasks)
        {
            _waits.AddRange(tasks);
            return this;
        }

         public AsyncWaiterBuilder Or(TimeSpan time)
        {
            // Timeouts are not combined here; GetTasks keeps only the shortest.
            _waits.Add(time);
            return this;
        }

        /// <summary>
        /// A token that can never be cancelled, such as CancellationToken.None, adds nothing to the
        /// race.
        /// </summary>
        public AsyncWaiterBuilder Or(CancellationToken token)
        {
            _waits.Add(token);
            return this;
        }

        public AsyncWaiterBuilder Or(AsyncAutoResetEvent resetEvent)
        {
            _waits.Add(resetEvent);
            return this;
        }

        public AsyncWaiterBuilder Or(AsyncManualResetEvent resetEvent)
        {
            _waits.Add(resetEvent);
            return this;
        }

        public sealed class AsyncWaiter
        {
            public AsyncWaiter(AsyncWaiterBuilder builder)
            {
                Builder = builder;
            }

            private AsyncWaiterBuilder Builder { get; }

            public async Task<object> WaitAsync()
            {
                using CancellationTokenSource cts = new CancellationTokenSource();

                // ToList runs the whole iterator before the race, so every wait is started and any
                // unsupported entry throws before anything is awaited.
                var tasks = GetTasks(Builder, cts.Token).ToList();
                // Without this check, a list of only nulls or non-cancellable tokens would produce
                // an empty race.
                if (tasks.Count == 0)
                {
                    return null;
                }

                try
                {
                    // WhenAny completes with the first finished task even if it faulted or was
                    // cancelled, so a cancelled token wins without throwing here.
                    var result = await Task.WhenAny(tasks.ConvertAll((x) => x.Task)).ConfigureAwait(false);
                    // If the same task was added twice, Find returns the first matching entry's
                    // source.
                    return tasks.Find((t) => t.Task == result).Item1;
                }
                finally
                {
                    try
                    {
                        // Cancelling ends the pending auto-reset waits and the timeout delay that
                        // lost the race.
                        cts.Cancel();
                    }
                    catch
                    {
                    }

                    foreach (var item in tasks)
                    {
                        try
                        {
                            // Disposing the token task source removes its registration on the
                            // caller's token; plain tasks have no helper to dispose.
                            item.awaiter?.Dispose();
                        }
                        catch
                        {
                        }
                    }
                }
            }

            /// <summary>
            /// Lazy iterator that pairs each source with its task and an optional helper to
            /// dispose; the single timeout entry is always yielded last.
            /// </summary>
            internal static IEnumerable<(object original, Task Task, IDisposable awaiter)> GetTasks(AsyncWaiterBuilder builder, CancellationToken waitAsyncCompleteToken)
            {
                TimeSpan? minTimeout = null;

                foreach (var wait in builder._waits)
                {
                    switch (wait)
                    {
                        case Task t:
                            yield return (t, t, null);
                            break;
                        case AsyncAutoResetEvent aw:
                            {
                                // Passing the internal token lets the cleanup withdraw this wait,
                                // so a later Set is not taken by a waiter that lost the race.
                                var task = aw.WaitAsync(waitAsyncCompleteToken);
                                yield return (aw, task, task);
                            }
                            break;
                        case AsyncManualResetEvent me:
                            {
                                var task = me.WaitAsync();
                                yield return (me, task, task);
                            }
                            break;
                        case TimeSpan dur:
                            // For example, Or(5s).Or(2s) gives one 2-second delay, and the
                            // 2-second TimeSpan is returned if it wins.
                            if ((minTimeout == null) || (dur < minTimeout))
                            {
                                minTimeout = dur;
                            }
                            break;
                        case CancellationToken t:
                            {
                                if (t.CanBeCanceled)
                                {
                                    if (waitAsyncCompleteToken.IsCancellationRequested)
                                    {
                                        yield return (t, TaskConstants.Canceled, null);
                                    }

                                    // The task ends as cancelled when t is cancelled; the helper
                                    // is disposed in WaitAsync's cleanup.
                                    var cts = t.ToCancellationTokenTaskSource();
                                    yield return (t, cts.Task, cts);
                                }
                            }
                            break;
                        case null:
                            break;
                        default:
                            throw new InvalidOperationException($"Unsupported type in AsyncWaiter: {wait.GetType()}");
                    }
                }

                if (minTimeout != null)
                {
                    // The delay is tied to the internal token, so it stops once another source
                    // wins.
                    var tmp = Task.Delay(minTimeout.Value, waitAsyncCompleteToken);

                    yield return (minTimeout, tmp, tmp);
                }
            }
        }
    }
}

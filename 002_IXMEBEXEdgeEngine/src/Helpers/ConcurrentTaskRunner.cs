using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <summary>
    /// Runs an action for each item added, taking items from <c>queue</c> in its order, at most <see cref="MaxConcurrent"/> at a time
    /// (0 pauses it) until the cancellation token is cancelled.
    /// </summary>
    public class ConcurrentTaskRunner<T>
    {
        private readonly object _lock = new object();
        private readonly Func<T, CancellationToken, Task> _action;
        private readonly IProducerConsumerCollection<T> _queue;
        private readonly CancellationToken _cancellation;
        private int _maxConcurrent;
        private int _executing;

        public ConcurrentTaskRunner(int maxConcurrent, Func<T, CancellationToken, Task> action, IProducerConsumerCollection<T> queue, CancellationToken cancellation)
        {
            _maxConcurrent = maxConcurrent;
            _action = action;
            _queue = queue;
            _cancellation = cancellation;
        }

        public int MaxConcurrent
        {
            get { lock (_lock) return _maxConcurrent; }
            set
            {
                lock (_lock) _maxConcurrent = value;
                RunQueued();
            }
        }

        public int Executing { get { lock (_lock) return _executing; } }

        public int Queued => _queue.Count;

        public int Count => Executing + Queued;

        public void Add(T item)
        {
            _queue.TryAdd(item);
            RunQueued();
        }

        private void RunQueued()
        {
            while (true)
            {
                T item;
                lock (_lock)
                {
                    if (_cancellation.IsCancellationRequested || _executing >= _maxConcurrent || !_queue.TryTake(out item))
                        return;
                    _executing++;
                }

                _ = Task.Run(async () =>
                {
                    try
                    {
                        await _action(item, _cancellation).ConfigureAwait(false);
                    }
                    finally
                    {
                        lock (_lock) _executing--;
                        RunQueued();
                    }
                });
            }
        }
    }
}

using System;
using System.Threading.Tasks;
using System.Threading;
using System.Runtime.CompilerServices;
using Nito.AsyncEx;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class AsyncWaiter
    {
        private readonly TaskCompletionSource<object> _result = new TaskCompletionSource<object>();

        // Used to attach to and cancel the task
        private readonly CancellationTokenSource _internalTaskCancellation = new CancellationTokenSource();

        public AsyncWaiter(Task task)
        {
            Or(task);
        }

        public AsyncWaiter(CancellationToken token)
        {
            Or(token);
        }

        public AsyncWaiter(TimeSpan timeout)
        {
            Or(timeout);
        }

        public AsyncWaiter(AsyncAutoResetEvent autoResetEvent)
        {
            Or(autoResetEvent);
        }

        public AsyncWaiter(AsyncManualResetEvent manualResetEvent)
        {
            Or(manualResetEvent);
        }

        public AsyncWaiter()
        { }

        public TaskAwaiter<object> GetAwaiter()
        {
            return _result.Task.GetAwaiter();
        }

        // Wait for this task or another to complete
        // When one of the tasks is complete, any others are cancelled
        public AsyncWaiter Or(Task task)
        {
            return Or(task, () => task);
        }

        // Additional logic can be composed onto the result to resolve or cancel the future
        protected AsyncWaiter Or(Task task, Func<object> resultFunc)
        {
            task.ContinueWith(r =>
            {
                if (r.IsCanceled)
                    _result.TrySetCanceled();
                else if (r.IsFaulted)
                    _result.TrySetException(r.Exception);
                else
                    _result.TrySetResult(resultFunc?.Invoke());
                
                _internalTaskCancellation.Cancel();
            });

            return this;
        }

        // completes the future when the time has elapsed
        // returns the original time supplied
        public AsyncWaiter Or(TimeSpan time)
        {
            return Or(Task.Delay(time, _internalTaskCancellation.Token), () => time);
        }

        // The wait is over when the cancellation token is canceled
        // returns the token that was canceled
        public AsyncWaiter Or(CancellationToken token)
        {
            token.Register(() =>
            {
                _result.TrySetResult(token);
                _internalTaskCancellation.Cancel();
            });

            return this;
        }

        // completes the future when AsyncAutoResetEvent.set is called
        // returns the resetEvent
        public AsyncWaiter Or(AsyncAutoResetEvent resetEvent)
        {
            return Or(resetEvent.WaitAsync(_internalTaskCancellation.Token), () => resetEvent);
        }

        // completes the future when AsyncManualResetEvent.set is called
        // returns the resetEvent
        public AsyncWaiter Or(AsyncManualResetEvent resetEvent)
        {
            return Or(resetEvent.WaitAsync(), () => resetEvent);
        }
    }
}

/*
 * Pairs the send and receive tasks of one SNMP request and lets callers attach callbacks fluently,
 * each method returning the same instance for chaining.
 */
using System;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Communication
{
    public class SnmpRequestResult
    {
        public SnmpRequestResult(Task<DateTime> sentTask, Task<SnmpResult> receivedTask)
        {
            Sent = sentTask;
            Received = receivedTask;
        }

        public Task<DateTime> Sent { get; }
        public Task<SnmpResult> Received { get; }

        /// <summary>
        /// The action runs on a pool thread after Sent completes successfully.
        /// </summary>
        public SnmpRequestResult OnSentSuccess(Action<DateTime> action)
        {
            Sent.ContinueWith(x =>
                {
                    action(x.Result);
                }, TaskContinuationOptions.OnlyOnRanToCompletion);
            return this;
        }

        /// <summary>
        /// Each call adds its own continuation, and a faulted or cancelled task runs none of them.
        /// Results are routed by type: SnmpErrorResult goes only to OnReceiveError, and everything
        /// else only here.
        /// </summary>
        public SnmpRequestResult OnReceiveSuccess(Action<SnmpResult> action)
        {
            Received.ContinueWith(x =>
                {
                    if (!(x.Result is SnmpErrorResult))
                        action(x.Result);
                }, TaskContinuationOptions.OnlyOnRanToCompletion);
            return this;
        }

        public SnmpRequestResult OnReceiveError(Action<SnmpErrorResult> action)
        {
            Received.ContinueWith(x =>
                {
                    if (x.Result is SnmpErrorResult errorResult)
                        action(errorResult);
                }, TaskContinuationOptions.OnlyOnRanToCompletion);
            return this;

        }
    }
}

/*
 * Queues SNMP GET and GETNEXT requests, sends them over UDP with limits on how many are in flight,
 * matches replies back to their requests, and completes each request's tasks with a typed result
 * or an error. Callers add a PendingRequest to the shared PendingRequestCollection and get back an
 * SnmpRequestResult that wraps its sent and received tasks. A dedicated sender thread picks
 * requests by priority and per-target limits, and a periodic cleanup loop retries or fails
 * requests whose response timeout has passed. Datagrams from the IPv4 and IPv6 sockets go to
 * RecieveHandler, which parses them, removes the matching request and completes it, re-queues it
 * after SNMPv3 time-window or engine-ID reports, or fails it. The collection signals an
 * AutoResetEvent on every change so the sender wakes promptly, and SnmpStats reads the same
 * collection to report queue counts and ages.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using static IXMEBEX.Edge.Common.Communication.MibBase;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Transition;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using Lextm.SharpSnmpLib;
using Lextm.SharpSnmpLib.Messaging;
using Lextm.SharpSnmpLib.Security;
using NLog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using static IXMEBEX.Edge.Common.Communication.MibBase.snmpv2.snmpModules;
using static IXMEBEX.Edge.Common.Communication.MibBase.snmpv2.snmpModules.snmpUsmMIB.usmMIBObjects;

namespace IXMEBEX.Edge.Engine.Communication
{
    /// <summary>
    /// Owns the two sockets, the pending-request collection and the cancellation source. Both
    /// background loops start in the constructor, and disposing through IDisposable stops them and
    /// fails whatever is still pending.
    /// </summary>
    public class AsyncSnmp : IDisposable, IAsyncSnmp
    {
        /// <summary>
        /// SnmpLog receives per-packet detail, mostly at Trace. MainLog receives summary warnings
        /// and errors that are meant to be read without packet detail.
        /// </summary>
        private static readonly NLog.Logger SnmpLog;
        private static readonly NLog.Logger MainLog;

        /// <summary>
        /// Upper bound for timeout retries. DefaultRetries is clamped to it, and each
        /// PendingRequest clamps its own count to it again, so the doubled retries for high
        /// priorities also stop at 50.
        /// </summary>
        public const int MAX_TIMEOUT_RETRIES = 50;
        /// <summary>
        /// Number of re-sends an SNMPv3 request gets after usmStatsNotInTimeWindows or
        /// usmStatsUnknownEngineIDs reports. Targets that are not SnmpV3Endpoint get zero.
        /// </summary>
        public const int SNMPV3_REPORT_RETRIES = 3;

        public enum PacketDirection
        {
            Inbound,
            Outbound
        }
        /// <summary>
        /// Selects which retry budget PendingRequest.Retry draws from. The timeout budget and the
        /// SNMPv3 report budget are counted separately, so using one never reduces the other.
        /// </summary>
        public enum RetryType
        {
            ResponseTimeout,
            Snmpv3Report
        }

        /// <summary>
        /// Runs once per process, not once per instance. SendInterval becomes the longest time the
        /// sender thread waits between checks of the queue, and the Messenger setting is static in
        /// the SNMP library, so it applies to every instance.
        /// </summary>
        static AsyncSnmp()
        {
            SnmpLog = LogManager.GetLogger("SNMP.Detail");
            MainLog = LogManager.GetLogger("SNMP");
            SendInterval = 2.Seconds();
            Messenger.UseFullRange = false;
        }

        /// <summary>
        /// Takes timeout, retry counts and concurrency limits from the default configuration.
        /// </summary>
        public AsyncSnmp() : this(DefaultIxmebexConfig.Default)
        {
        }

        /// <summary>
        /// The IPv6 socket is created only when the OS supports IPv6. Without it, IPv6 targets fail
        /// in GetSocket with NotSupportedException, and that error becomes a failed request.
        /// </summary>
        public AsyncSnmp(IIxmebexConfig ixmebexConfig)
            : this(new AsyncUdpSocket(AddressFamily.InterNetwork),
                   Socket.OSSupportsIPv6 ? new AsyncUdpSocket(AddressFamily.InterNetworkV6) : null,
                   ixmebexConfig)
        {
        }

        /// <summary>
        /// Period of the timeout sweep. A timeout is noticed up to one interval late: with a 2 s
        /// timeout and a 1 s interval, the retry or failure comes roughly 2 to 3 s after the
        /// request was marked sent.
        /// </summary>
        public TimeSpan CleanupInterval { get; set; } = 1.Seconds();

        protected CancellationTokenSource Cancellation { get; } = new CancellationTokenSource();

        /// <summary>
        /// Shared by callers that queue requests, the sender thread, the cleanup loop and the
        /// receive handler. It is the only place where request state lives between those threads.
        /// </summary>
        public PendingRequestCollection PendingRequests { get; } = new PendingRequestCollection();

        /// <summary>
        /// Subscribes to both sockets, clamps timeout and retries from configuration, and starts
        /// the cleanup loop and the sender thread.
        /// </summary>
        public AsyncSnmp(AsyncUdpSocket udpSocketIPv4, AsyncUdpSocket udpSocketIPv6, IIxmebexConfig ixmebexConfig)
        {
            IxmebexConfig = ixmebexConfig;

            UdpSocketV4 = udpSocketIPv4;
            UdpSocketV4.OnReceive += RecieveHandler;

            UdpSocketV6 = udpSocketIPv6;
            if (UdpSocketV6 != null) UdpSocketV6.OnReceive += RecieveHandler;

            // A null config value falls back to the default config. Example: a timeout of 0 ms
            // becomes 1 ms, and 900000 ms becomes 10 minutes.
            DefaultTimeout =
                (IxmebexConfig.SnmpTimeout ?? DefaultIxmebexConfig.SnmpTimeout).Milliseconds()
                .MinimumValue(1.Milliseconds())
                .MaximumValue(10.Minutes());

            // Negative retry counts become 0, and anything above 50 becomes 50.
            DefaultRetries =
                (IxmebexConfig.SnmpRetries ?? DefaultIxmebexConfig.SnmpRetries)
                .MinimumValue(0)
                .MaximumValue(MAX_TIMEOUT_RETRIES);

            SnmpLog.Info("Listening on " + UdpSocketV4.LocalEndPoint + " and " + UdpSocketV6?.LocalEndPoint);

            // Cleanup loop on the thread pool. It ends when cancellation is requested, at the
            // latest when the pending Task.Delay is cancelled.
            Task.Run(async () =>
            {
                while (Cancellation.IsCancellationRequested == false)
                {
                    CleanupTracking();

                    await Task.Delay(CleanupInterval, Cancellation.Token).ConfigureAwait(false);
                }

                MainLog.Trace("Ending CleanupTracking() loop");
            });

            // LongRunning gives the sender its own thread, because SendQueuedRequests blocks in
            // WaitHandle.WaitAny instead of awaiting.
            Task.Factory.StartNew(() =>
            {
                SendQueuedRequests(Cancellation.Token);

                MainLog.Trace("Ending SendQueuedRequests() loop");
            }, TaskCreationOptions.LongRunning);

        }

        /// <summary>
        /// Cancels first so both loops stop. It then detaches the receive handlers so late
        /// datagrams are not processed, and finally fails every remaining request through
        /// CleanupTracking.
        /// </summary>
        void IDisposable.Dispose()
        {
            Cancellation.Cancel();
            Cancellation.Dispose();
            UdpSocketV4.OnReceive -= RecieveHandler;
            if (UdpSocketV6 != null) UdpSocketV6.OnReceive -= RecieveHandler;
            CleanupTracking(disposing: true);
        }

        public TimeSpan DefaultTimeout { get; }
        public int DefaultRetries { get; }

        /// <summary>
        /// Receives the direction and byte count of each packet. It is always invoked on the thread
        /// pool, so a slow callback does not delay sending or parsing.
        /// </summary>
        public Action<PacketDirection, int> PacketTransferredCallback { get; set; }

        protected static TimeSpan SendInterval { get; }

        /// <summary>
        /// Read from the configuration on every sender pass, so a replaced IxmebexConfig takes
        /// effect on the next pass. It is never below 1.
        /// </summary>
        protected int ConcurrentRequestLimit => (IxmebexConfig.SnmpMaxConcurrent ?? DefaultIxmebexConfig.SnmpMaxConcurrent).MinimumValue(1);

        /// <summary>
        /// Caps how many requests to one IPEndPoint may be started but unanswered at once. Like the
        /// overall limit, it is re-read on every pass and never below 1.
        /// </summary>
        protected int ConcurrentPerTargetLimit => (IxmebexConfig.SnmpMaxPerTarget ?? DefaultIxmebexConfig.SnmpMaxPerTarget).MinimumValue(1);

        protected AsyncUdpSocket UdpSocketV4 { get; }

        protected AsyncUdpSocket UdpSocketV6 { get; }

        public IIxmebexConfig IxmebexConfig { get; set; }

        /// <summary>
        /// Each timed-out request is either re-queued through Retry under the same key, or removed
        /// and completed with a timeout error. With disposing set, every remaining request is then
        /// failed with "Request Canceled" and the collection is emptied.
        /// </summary>
        protected void CleanupTracking(bool disposing = false)
        {
            DateTime now = DateTime.UtcNow;

            // Find any inprogress items that have timed out.
            List<string> expiring = PendingRequests.FindExpiringKeys();

            if (expiring.Count > 0) SnmpLog.Trace(() => $"Cleanup: {expiring.Count} of {PendingRequests.Count} expiring..");

            foreach (string key in expiring)
            {
                PendingRequests.TryModify(key, request =>
                {
                    // FindExpiringKeys only returns requests that have Sent set, but the request
                    // can change between that scan and this callback, hence the fallback.
                    TimeSpan timeoutTime = request.Sent.HasValue ? now.Subtract(request.Sent.Value) : Timeout.InfiniteTimeSpan;

                    // Retry resets the request to unsent, so the sender picks it up again. It
                    // returns false once the timeout budget is spent.
                    if (request.Retry(PendingRequests, RetryType.ResponseTimeout))
                    {
                        // RemainingTimeoutRetries has already been decremented inside Retry by
                        // this point.
                        SnmpLog.Trace(() => $"Timeout to {request} after {Math.Round(timeoutTime.TotalSeconds, 2)}s: retrying ({request.RemainingTimeoutRetries + 1} attempt(s) remain)");
                    }
                    else
                    {
                        // Mark this request as failed
                        var removed = PendingRequests.TryRemove(key);

                        if (removed != null)
                        {
                            // The privacy variant is chosen only for an SNMPv3 endpoint with
                            // privacy whose last received message was a report of
                            // usmStatsNotInTimeWindows or usmStatsUnknownEngineIDs. Every other
                            // case gets a plain SnmpTimeoutException.
                            SnmpException exception = removed.Target is SnmpV3Endpoint v3Endpoint &&
                                                      v3Endpoint.PrivMode != UsmPrivMode.NoPriv &&
                                                      v3Endpoint.LastMessageReceived is ReportMessage lastMessage &&
                                                      lastMessage.Variables().FirstOrDefault() is { } variable &&
                                                      (variable.Id.Equals(usmStats.usmStatsNotInTimeWindows) ||
                                                       variable.Id.Equals(usmStats.usmStatsUnknownEngineIDs))
                                ? new SnmpPrivacyTimeoutException(removed.Target, request.SnmpRequestType, request.RequestedOid, timeoutTime)
                                : new SnmpTimeoutException(removed.Target, request.SnmpRequestType, request.RequestedOid, timeoutTime);

                            SnmpLog.Warn($"{request}: {exception.Message}: not retrying");
                            // Timeouts of Discovery-priority requests are logged at Debug in the
                            // main log. All other priorities log at Error.
                            MainLog.Log(request.Priority == SnmpQueuePriority.Discovery ? LogLevel.Debug : LogLevel.Error,
                                        $"{request}: {exception.Message}: not retrying");

                            // Completing on a pool task keeps caller continuations out of the
                            // TryModify callback. The Try variant returns false instead of
                            // throwing if the request was already completed.
                            Task.Run(() => removed.TryInvokeCallback(exception));
                        }
                    }
                });
            }

            if (disposing)
            {
                // Each request is completed on its own pool task. The enumeration and the Clear
                // below run without waiting for those tasks.
                foreach (var item in PendingRequests)
                {
                    Task.Run(() => item.InvokeCallback(new SnmpException("Request Canceled")));
                }

                PendingRequests.Clear();
            }
        }

        /// <summary>
        /// Blocks the calling thread, polling every 250 ms, until the collection is empty. With
        /// logProgress it reports the count at most once every 5 s; because lastMessageInfoSent
        /// starts at MinValue, the first report comes after the first poll.
        /// </summary>
        public void WaitAll(bool logProgress = false)
        {
            DateTime lastMessageInfoSent = DateTime.MinValue;

            while (PendingRequests.Count > 0)
            {
                Task.Delay(250).Wait();

                if (logProgress && DateTime.UtcNow.Subtract(lastMessageInfoSent).TotalSeconds > 5)
                {
                    MainLog.Info($"SNMP waiting for {PendingRequests.Count} pending requests..");
                    SnmpLog.Info($"SNMP waiting for {PendingRequests.Count} pending requests..");

                    lastMessageInfoSent = DateTime.UtcNow;
                }
            }
        }

        /// <summary>
        /// Returns false if the collection has not emptied within overallTimeout. The polling task
        /// is not stopped and keeps running until the collection empties.
        /// </summary>
        public bool WaitAll(TimeSpan overallTimeout, bool logProgress = false)
        {
            return Task.Factory.StartNew(() => WaitAll(logProgress)).Wait(overallTimeout);
        }

        // Find an input socket based on the target IP family
        protected AsyncUdpSocket GetSocket(PendingRequest pendingRequest)
        {
            // An exception thrown here faults the SendRequest task. The sender's continuation then
            // removes the request and completes it with a send error.
            switch (pendingRequest.Target.Target.AddressFamily)
            {
                case AddressFamily.InterNetwork:
                    return UdpSocketV4;
                case AddressFamily.InterNetworkV6:
                    return UdpSocketV6 ?? throw new NotSupportedException($"IPv6 is not available here for target {pendingRequest.Target.Target}");
                default:
                    throw new ArgumentException("target", $"Unsupported address family in target {pendingRequest.Target.Target}");
            }
        }

        // Continuously send queued requests in a dedicated thread.
        protected void SendQueuedRequests(CancellationToken cancellationToken)
        {
            // Each pass waits for a collection change or SendInterval, then starts as many
            // requests as ConcurrentRequestLimit minus the requests already started allows.
            while (cancellationToken.IsCancellationRequested == false)
            {
                try
                {
                    // Wait returns true on a change and also when SendInterval elapses, so a pass
                    // runs at least every 2 s. It returns false only when cancellation is
                    // signalled.
                    if (PendingRequests.Wait(cancellationToken))
                    {
                        // Counts requests with SendStarted set. That includes requests whose send
                        // is still running and requests already sent but not yet answered.
                        int numWaitingReplies = PendingRequests.NumSent();

                        // Example: a limit of 10 with 7 requests started gives 3. With 10 or more
                        // started, the value is zero or negative and the pass sends nothing.
                        int maxToSend = ConcurrentRequestLimit - numWaitingReplies;

                        // Computed before the capacity check. Take with a zero or negative count
                        // yields an empty list, so nothing is picked when capacity is exhausted.
                        List<KeyValuePair<string, PendingRequest>> toSend = PendingRequests.GetNextToSend(maxToSend, ConcurrentPerTargetLimit);

                        // It is possible that we have the maximum number of concurrent requests sent,
                        // It is also possible that we have no requests queued for sending.
                        if (maxToSend <= 0)
                        {
                            SnmpLog.Trace(() => $"SendQueuedRequests: numWaitingReplies {numWaitingReplies}; maxToSend: {maxToSend}; PendingRequests total {PendingRequests.Count}; Not sending anything");
                            continue;
                        }
                        else if (PendingRequests.Count > 0)
                        {
                            SnmpLog.Trace(() => $"SendQueuedRequests: numWaitingReplies {numWaitingReplies}; maxToSend: {maxToSend}; toSend {toSend.Count()}; PendingRequests total {PendingRequests.Count}");
                        }

                        foreach (var pendingRequest in toSend)
                        {
                            // Set before sending, so the next pass counts this request as in
                            // flight and GetNextToSend does not pick it again while the send is
                            // still running.
                            pendingRequest.Value.SendStarted = DateTime.UtcNow;

                            // Not awaited, so sends overlap. The continuation records each outcome
                            // when its send finishes.
                            SendRequest(pendingRequest.Value)
                                .ContinueWith(r =>
                                {
                                    // A false result, a fault (such as a null message or an
                                    // unsupported address family) or a cancellation all fail the
                                    // request. It is removed, Sent is set to MinValue, which also
                                    // completes SentTask with MinValue, and the received task gets
                                    // an error result.
                                    if (r.IsFaulted || r.IsCanceled || r.Result == false)
                                    {
                                        string message = "Unknown failure";
                                        if (r.Exception != null) message = r.Exception.GetBaseException().Message;
                                        else if (r.IsCanceled) message = "Send canceled";
                                        SnmpLog.Warn($"Failed to send {pendingRequest}: {message}");
                                        PendingRequests.TryRemove(pendingRequest.Key);
                                        pendingRequest.Value.Sent = DateTime.MinValue;
                                        pendingRequest.Value.TryInvokeCallback(new SnmpException("Failed to send request: " + message));
                                    }
                                    else
                                    {
                                        // Sent starts the response timeout that FindExpiringKeys
                                        // checks. SentTask keeps the time of the first successful
                                        // send only; later sends after a retry do not change it.
                                        pendingRequest.Value.Sent = DateTime.UtcNow;
                                    }
                                }, cancellationToken);
                        }
                    }
                }
                catch (Exception ex1)
                {
                    // Any error in a pass is logged and the loop continues. Only cancellation ends
                    // the loop.
                    var ex = ex1.GetBaseException();
                    if (SnmpLog.IsDebugEnabled)
                        SnmpLog.Debug($"Error in SendQueuedRequests: {ex}");
                    else
                        SnmpLog.Warn("Error in SendQueuedRequests: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Builds a new message from the stored generator on every call, including retries. It
        /// records the message's request id so RecieveHandler can match the reply, then sends the
        /// encoded bytes to the target's IPEndPoint.
        /// </summary>
        protected async Task<bool> SendRequest(PendingRequest pendingRequest)
        {
            SnmpLog.Trace(() => $"Sending {pendingRequest} (queued {DateTime.UtcNow.Subtract(pendingRequest.Queued)} ago)");


            var message = pendingRequest.GenerateMessage(pendingRequest.RequestedOid);
            if (message is null)
                throw new Exception($"Failed to generate {pendingRequest.SnmpRequestType} {pendingRequest.RequestedOid} for {pendingRequest.Target}");
            // Overwritten on every send, so a reply is matched only against the id of the most
            // recent send of this request.
            pendingRequest.SnmpRequestId = message.RequestId().ToString();

            byte[] rawPacketData = message.ToBytes();

            bool success = await GetSocket(pendingRequest).Send(pendingRequest.Target.Target, rawPacketData);

            if (success)
            {
                if (PacketTransferredCallback != null)
                    Task.Run(() => PacketTransferredCallback(PacketDirection.Outbound, rawPacketData.Length));

                // The structured entry is written when the using block disposes it. qtime is the
                // time since SendStarted, which covers building and sending the message.
                using (var logEntry = SnmpLog.LogStructured(LogLevel.Trace,
                                                            "SENT:",
                                                            null))
                {
                    logEntry["endpoint"] = pendingRequest.Target.ToString();
                    logEntry["type"] = pendingRequest.SnmpRequestType;
                    logEntry["oid"] = pendingRequest.RequestedOid.ToString();
                    logEntry["reqId"] = pendingRequest.SnmpRequestId;
                    logEntry["engineId"] = message.Parameters?.EngineId?.ToHexString();
                    logEntry["engineBoots"] = message.Parameters?.EngineBoots?.ToNativeType();
                    logEntry["engineTime"] = message.Parameters?.EngineTime?.ToNativeType();
                    if (pendingRequest.Target is SnmpV3Endpoint v3Endpoint)
                    {
                        logEntry["user"] = v3Endpoint.Username;
                        logEntry["context"] = v3Endpoint.ContextName;
                        logEntry["auth"] = v3Endpoint.AuthMode.ToString();
                        logEntry["priv"] = v3Endpoint.PrivMode.ToString();
                    }
                    logEntry["pri"] = pendingRequest.Priority.ToString();
                    logEntry["seqId"] = pendingRequest.PendingRequestId.ToString();
                    logEntry["qtime"] = $"{DateTime.UtcNow.Subtract(pendingRequest.SendStarted.Value).TotalSeconds}s";
                }
            }
            else
            {
                SnmpLog.Warn(() => $"Failed to send {pendingRequest} (queued {DateTime.UtcNow.Subtract(pendingRequest.Queued)} ago)");
            }

            return success;
        }


        /// <summary>
        /// Each request gets a new Guid, so its key differs from every other request's key; the
        /// duplicate branch would only be reached by a key collision. The returned result exposes
        /// the request's SentTask and ReceivedTask.
        /// </summary>
        protected SnmpRequestResult QueueRequestInternal(string requestType,
                                                         Func<ObjectIdentifier, ISnmpMessage> message,
                                                         SnmpEndpoint target,
                                                         ObjectIdentifier requestedOid,
                                                         SnmpQueuePriority priority,
                                                         TimeSpan timeout,
                                                         int retries)
        {
            var pendingRequest = new PendingRequest(target, message, requestedOid, requestType, timeout, priority, retries);

            if (PendingRequests.TryAdd(pendingRequest) == false)
            {
                throw new InvalidOperationException("Duplicate requestId");
            }
            else
            {
                SnmpLog.Trace($"Queued requestId {pendingRequest}");

                return pendingRequest.GetSnmpRequestResult();
            }
        }

        /// <summary>
        /// Example: DefaultRetries 3 gives 6 for ExtraHigh, Highest and Configuration, and 3 for
        /// every other priority. The PendingRequest constructor caps the result at 50.
        /// </summary>
        private int GetNumRetries(SnmpQueuePriority priority)
        {
            switch (priority)
            {
                case SnmpQueuePriority.ExtraHigh:
                case SnmpQueuePriority.Highest:
                case SnmpQueuePriority.Configuration:
                    return DefaultRetries * 2;
            }
            return DefaultRetries;
        }

        /// <summary>
        /// Uses DefaultTimeout and retries based on priority. Scan is the default priority.
        /// </summary>
        public SnmpRequestResult Get(SnmpEndpoint target,
                                     ObjectIdentifier oid,
                                     SnmpQueuePriority priority = SnmpQueuePriority.Scan)
        {
            return Get(target, oid, priority, DefaultTimeout, GetNumRetries(priority));
        }

        public SnmpRequestResult Get(SnmpEndpoint target,
                                     ObjectIdentifier oid,
                                     SnmpQueuePriority priority,
                                     TimeSpan timeout,
                                     int retries)
        {
            // target.GenerateGet is stored, not called here. The message is built only when the
            // sender picks the request, and it is built again on each retry.
            return QueueRequestInternal("GET", target.GenerateGet, target, oid, priority, timeout, retries);
        }

        public SnmpRequestResult GetNext(SnmpEndpoint target,
                                         ObjectIdentifier oid,
                                         SnmpQueuePriority priority = SnmpQueuePriority.Scan)
        {
            return GetNext(target, oid, priority, DefaultTimeout, GetNumRetries(priority));
        }

        public SnmpRequestResult GetNext(SnmpEndpoint target,
                                         ObjectIdentifier oid,
                                         SnmpQueuePriority priority,
                                         TimeSpan timeout,
                                         int retries)
        {
            // Follows the same path as Get; only the message generator and the "GETNEXT" type
            // label differ.
            return QueueRequestInternal("GETNEXT", target.GenerateGetNext, target, oid, priority, timeout, retries);
        }

        // Async response handler with basic sanity and error checking built in.

        protected void RecieveHandler(object sender, UdpReceiveResult result)
        {
            // Handles every datagram from either socket. It finds the sender among the pending
            // targets to get the SNMPv3 user registry, parses the packet, then matches each
            // message by endpoint and request id and dispatches on the message type.
            try
            {
                // Obtain privacy password from target endpoint to decrypt response
                SnmpEndpoint targetEndpoint = PendingRequests.FindSnmpEndpointByIPEndpoint(result.RemoteEndPoint);
                var targetEndpointV3 = targetEndpoint as SnmpV3Endpoint;
                // targetEndpoint comes from matching the address bytes only, ignoring the port,
                // against pending requests. When no pending request targets that address it is
                // null, and an empty UserRegistry is passed to the parser.
                UserRegistry userRegistry = targetEndpointV3?.UserRegistry ?? new UserRegistry();
                string endpoint = targetEndpoint?.ToString() ?? result.RemoteEndPoint.ToString();
                SnmpLog.Trace($"{result.Buffer.Length} bytes from {endpoint}");

                // Periodic update the monitor with the size of the packet
                if (PacketTransferredCallback != null)
                {
                    Task.Run(() => PacketTransferredCallback(PacketDirection.Inbound, result.Buffer.Length));
                }

                var messages = MessageFactory.ParseMessages(result.Buffer, userRegistry);
                if (messages.Count == 0)
                {
                    SnmpLog.Warn($"Received {result.Buffer.Length} bytes from {endpoint} but no messages parsed");
                }
                else
                {
                    foreach (var message in messages)
                    {
                        string requestId = message.RequestId().ToString();
                        DateTime received = DateTime.UtcNow;

                        using (var logEntry = SnmpLog.LogStructured(LogLevel.Trace,
                            "RECV: ",
                            "endpoint",
                            "type",
                            "reqId",
                            "oid",
                            "oidName",
                            "errorStatus",
                            "errorIndex"))
                        {
                            logEntry["endpoint"] = endpoint;
                            logEntry["type"] = message.GetType().Name;
                            logEntry["reqId"] = requestId;

                            var recVariables = message.Variables();
                            var recVariable = recVariables?.FirstOrDefault();
                            logEntry["oid"] = recVariable?.Id.ToString();
                            logEntry["data"] = recVariable?.Data?.ToNativeType();
                            logEntry["snmp"] = message.Version.ToString();
                            if (message.Version == VersionCode.V3)
                            {
                                logEntry["security"] = message.GetAuthString();
                                logEntry["engineId"] = message.Parameters?.EngineId?.ToHexString();
                                logEntry["engineBoots"] = message.Parameters?.EngineBoots.ToNativeType();
                                logEntry["engineTime"] = message.Parameters?.EngineTime.ToNativeType();
                            }
                            PendingRequest pendingRequest = null;
                            if (targetEndpoint != null)
                            {
                                targetEndpoint.LastMessageReceived = message; // update last-known EngineId and EngineTime

                                // The key combines the endpoint's own IPEndPoint with the Guid of
                                // the request that carries this request id. This returns null for
                                // replies to requests that already timed out, or whose
                                // SnmpRequestId has since been replaced by a later send.
                                pendingRequest = PendingRequests.TryRemove(targetEndpoint.Target, requestId);
                                if (pendingRequest != null)
                                {
                                    logEntry["pri"] = pendingRequest.Priority.ToString();
                                    // rtt is null when Sent is not yet set, for example when a
                                    // reply arrives before the send continuation has marked the
                                    // request as sent.
                                    logEntry["rtt"] = pendingRequest.Sent.HasValue ? $"{(decimal)received.Subtract(pendingRequest.Sent.Value).TotalSeconds}s" : null;
                                    logEntry["seqId"] = pendingRequest.PendingRequestId.ToString();
                                }
                            }

                            switch (message)
                            {
                                case MalformedMessage malformed:
                                    logEntry["type"] = "MALFORMED";

                                    // Grab seqId from malformed message (whether it matches or not)
                                    string reqIdInReport = Regex.Match(malformed.EncryptedScope.ToString(), "(?<=seq: )(.*)(?=; status:)").Groups[0].Value;

                                    // The id is taken from the text between "seq: " and ";
                                    // status:" in the encrypted scope. An empty match leaves
                                    // requestId as parsed, and either way only the log uses it,
                                    // because pendingRequest was looked up before the switch.
                                    if (!string.IsNullOrWhiteSpace(reqIdInReport))
                                        requestId = reqIdInReport;

                                    logEntry.Write(); // flush structured log properties

                                    SnmpLog.Warn($"Received a malformed packet from device {targetEndpoint.Target}. " +
                                                 $"EncryptedScope contains: {reqIdInReport} " +
                                                 $"Malformed message contains: {malformed} " +
                                                 $"UserRegistry {userRegistry}");
                                    MainLog.Warn($"Received a malformed packet from device {targetEndpoint.Target}.");

                                    // Only the request matched by the parsed request id is failed.
                                    // Other requests to the same device stay pending until they
                                    // get a reply or time out.
                                    if (pendingRequest != null)
                                    {
                                        pendingRequest.InvokeCallback(new SnmpMalformedException("Reply message from device is malformed.", malformed));
                                    }
                                    break;
                                case ReportMessage snmpReport: // presumably v3
                                    // Reports are handled only for SNMPv3 endpoints. The report's
                                    // first variable identifies which USM or target-MIB statistic
                                    // triggered it.
                                    string oidName = snmpv2.snmpModules.DecodeReportOid(recVariable.Id);
                                    logEntry["oidName"] = oidName;

                                    if (targetEndpointV3 == null)
                                    {
                                        logEntry["type"] = "NON-V3-REPORT";
                                        logEntry.Write(); // flush structured log properties
                                        SnmpLog.Warn($"Dropping REPORT {recVariable.Id} packet from non-SNMPv3 endpoint {result.RemoteEndPoint} with requestId {requestId}");
                                    }
                                    else
                                    {
                                        logEntry["type"] = "REPORT";

                                        // When the report's id matches no request, every pending
                                        // request for this endpoint is removed and handled
                                        // together. Example: three queued GETs to one SNMPv3
                                        // device and an unmatched usmStatsUnknownEngineIDs report
                                        // re-queue all three.
                                        var requests = pendingRequest == null ? PendingRequests.RemoveAllByEndpoint(targetEndpoint) : new List<PendingRequest> {pendingRequest};

                                        logEntry["reqIds"] = string.Join(",", requests.Select(x => x.SnmpRequestId));

                                        logEntry.Write(); // flush structured log properties

                                        // LastMessageReceived already holds this report, because
                                        // it was set above before the requests are re-queued here.
                                        // Example: with 3 report retries, a request survives three
                                        // such reports and fails on the fourth.
                                        if (recVariable.Id.Equals(usmStats.usmStatsNotInTimeWindows) || recVariable.Id.Equals(usmStats.usmStatsUnknownEngineIDs))
                                        {
                                            // retry missed requests and include Report response in result
                                            foreach (var request in requests)
                                            {
                                                if (request.Retry(PendingRequests, RetryType.Snmpv3Report))
                                                {
                                                    SnmpLog.Trace($"Re-queuing reqId={request.SnmpRequestId} seqId={request.PendingRequestId} due to REPORT {oidName}, {request.RemainingSnmpv3Retries + 1} tries remain");
                                                }
                                                else
                                                {
                                                    // return a failed result
                                                    request.InvokeCallback(new SnmpV3Exception($"SNMPv3 report retries exhausted ({oidName})", snmpReport));
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Maps the report statistic to a readable cause. Wrong
                                            // username, digest, security level, decryption or
                                            // context are not retried; every affected request
                                            // fails with that cause.
                                            string reportDescription =
                                                recVariable.Id.Equals(usmStats.usmStatsUnknownUserNames) ? $"Unknown username ({oidName})" :
                                                recVariable.Id.Equals(usmStats.usmStatsWrongDigests) ? $"Incorrect password, digest or key ({oidName})" :
                                                recVariable.Id.Equals(usmStats.usmStatsUnsupportedSecLevels) ? $"Unsupported security level ({oidName})" :
                                                recVariable.Id.Equals(usmStats.usmStatsDecryptionErrors) ? $"Decryption failure ({oidName})" :
                                                recVariable.Id.Equals(snmpTargetMIB.snmpTargetObjects.snmpUnavailableContexts) ||
                                                recVariable.Id.Equals(snmpTargetMIB.snmpTargetObjects.snmpUnknownContexts) ? $"Wrong context ({oidName})" :
                                                $"Unhandled SNMPv3 report response ({oidName})";

                                            foreach (var request in requests)
                                            {
                                                // return a failed result
                                                request.InvokeCallback(new SnmpV3Exception(reportDescription, snmpReport));
                                            }
                                        }
                                    }

                                    break;
                                case ResponseMessage snmpResponse:
                                    logEntry["err"] = snmpResponse.ErrorStatus.ToString();
                                    logEntry["errIdx"] = snmpResponse.ErrorIndex;

                                    if (pendingRequest != null)
                                    {
                                        logEntry["type"] = "RESPONSE";

                                        logEntry.Write(); // flush structured log properties

                                        // Error status is checked first, so an error reply never
                                        // reaches the data handling below, even if it carries
                                        // variables.
                                        if (snmpResponse.ErrorStatus != ErrorCode.NoError)
                                        {
                                            pendingRequest.InvokeCallback(new SnmpErrorException(snmpResponse.ErrorStatus, snmpResponse));
                                        }
                                        else if (recVariables.Count == 0)
                                        {
                                            // null response, with no errors?
                                            pendingRequest.InvokeCallback(new SnmpException("No data in response"));
                                        }
                                        else if (recVariables.Count > 1)
                                        {
                                            // This overload faults ReceivedTask through
                                            // SetException instead of completing it with an
                                            // SnmpErrorResult. Awaiting callers therefore see an
                                            // exception here rather than an error result.
                                            pendingRequest.InvokeCallback(new NotImplementedException("Multiple response objects received - support not implemented"));
                                        }
                                        else
                                        {
                                            // process the returned OIDs
                                            pendingRequest.InvokeCallback(recVariable.Id, recVariable.Data);
                                        }
                                    }

                                    // Non-error responses with an unknown or expired request Id are dropped
                                    break;
                                // Message types without a case above are logged as unknown, and
                                // the packet goes no further.
                                default:
                                    string type = message.GetType().Name;

                                    logEntry["type"] = "UNKNOWN-" + type;

                                    logEntry.Write(); // flush structured log properties

                                    MainLog.Warn($"Dropping unknown {type} packet from {result.RemoteEndPoint} with requestId {requestId}");
                                    break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // For any exception while processing the packet, it is logged to both logs, with
                // full detail only when debug logging is enabled.
                SnmpLog.Warn($"Exception processing packet from {result.RemoteEndPoint}: {(SnmpLog.IsDebugEnabled ? ex.ToString() : ex.Message)}");
                MainLog.Warn($"Exception processing packet from {result.RemoteEndPoint}: {(MainLog.IsDebugEnabled ? ex.ToString() : ex.Message)}");

                // Fails the requests whose target equals the remote IPEndPoint exactly, address
                // and port, unlike the address-only lookup at the top. TryInvokeCallback skips
                // requests that are already completed.
                string message = $"{result.RemoteEndPoint} failed to process an SNMP packet: {ex.GetMessages(10)}";

                // For ANY exception, just drop the packet and fail the pending request with that IP address
                PendingRequests.RemoveAllByEndpoint(result.RemoteEndPoint).ForEach(x => x.TryInvokeCallback(new SnmpException(message, message, ex.InnerException)));
            }
        }

        public ISnmpStats GetStats()
        {
            return new SnmpStats(this);
        }

        /// <summary>
        /// State of one request across its sends and retries. Its collection key never changes
        /// because it is built from the target and the Guid, while Sent, SendStarted and
        /// SnmpRequestId are reset or replaced on each retry.
        /// </summary>
        public class PendingRequest
        {
            private DateTime? _sent;

            /// <summary>
            /// Orders requests within a priority. It is reset on timeout retries, so a retried
            /// request moves behind others of the same priority; report retries keep their place.
            /// </summary>
            public DateTime Queued { get; private set; } = DateTime.UtcNow;

            /// <summary>
            /// Completes with the first value given to Sent. A failed send completes it with
            /// DateTime.MinValue.
            /// </summary>
            public TaskCompletionSource<DateTime> SentTask { get; } = new TaskCompletionSource<DateTime>();

            /// <summary>
            /// Completed once with an SnmpResult, an SnmpErrorResult or an exception. The non-Try
            /// InvokeCallback overloads throw if it is already completed.
            /// </summary>
            public TaskCompletionSource<SnmpResult> ReceivedTask { get; } = new TaskCompletionSource<SnmpResult>();

            internal PendingRequest(SnmpEndpoint target,
                                    Func<ObjectIdentifier, ISnmpMessage> messageFunc,
                                    ObjectIdentifier requestedOid,
                                    string requestType,
                                    TimeSpan timeout,
                                    SnmpQueuePriority priority,
                                    int retries)
            {
                Target = target;
                GenerateMessage = messageFunc;
                RequestedOid = requestedOid;
                SnmpRequestType = requestType;
                Timeout = timeout;
                Priority = priority;
                // The caller's count is capped again here. Example: 80 becomes 50.
                RemainingTimeoutRetries = retries.MaximumValue(MAX_TIMEOUT_RETRIES);
                // Only SnmpV3Endpoint targets can be re-queued after SNMPv3 reports.
                RemainingSnmpv3Retries = target is SnmpV3Endpoint ? SNMPV3_REPORT_RETRIES : 0;
                PendingRequestId = Guid.NewGuid();
            }

            public SnmpEndpoint Target { get; }
            public ObjectIdentifier RequestedOid { get; }
            public TimeSpan Timeout { get; }
            public int RemainingTimeoutRetries { get; private set; }
            public int RemainingSnmpv3Retries { get; private set; }
            public SnmpQueuePriority Priority { get; }
            /// <summary>
            /// The setter accepts a value only once. Retry clears the backing field directly so
            /// that the next send can set it again.
            /// </summary>
            public DateTime? Sent
            {
                get { return _sent; }
                internal set
                {
                    if (_sent.HasValue)
                        throw new InvalidOperationException("This request already marked as sent");
                    _sent = value;
                    if (value.HasValue) SentTask.TrySetResult(value.Value);
                }
            }

            /// <summary>
            /// Non-null means the sender has picked this request. NumSent and GetNextToSend rely on
            /// it, and Retry clears it so the request becomes sendable again.
            /// </summary>
            public DateTime? SendStarted { get; set; }
            public string SnmpRequestType { get; }
            public Guid PendingRequestId { get; }
            public string SnmpRequestId { get; set; }
            public Func<ObjectIdentifier, ISnmpMessage> GenerateMessage { get; }


            /// <summary>
            /// Maps the SNMP data type to a CLR result type. Only one branch can match a given
            /// object, and types not listed fall back to encoded bytes.
            /// </summary>
            public void InvokeCallback(ObjectIdentifier responseOid, ISnmpData data)
            {
                SnmpResult result = null;

                // There are potential issues where some returns are ASCII,
                // Others might make sense; but others will be non-printable.
                // We want to store the right type in Dynamo.


                // Straight Integers
                if (data is Integer32 int32)
                    result = new SnmpResult<int> { TypedResult = int32.ToInt32() };
                if (data is Counter32 counter32)
                    result = new SnmpResult<uint> { TypedResult = counter32.ToUInt32() };
                if (data is Counter64 counter64)
                    result = new SnmpResult<ulong> { TypedResult = counter64.ToUInt64() };
                if (data is Gauge32 gauge32)
                    result = new SnmpResult<uint> { TypedResult = gauge32.ToUInt32() };
                if (data is IP ip)
                    result = new SnmpResult<string> { TypedResult = ip.ToIPAddress().ToString() };

                if (data is Null)
                    result = new SnmpResult<object> { TypedResult = null };
                if (data is ObjectIdentifier oi)
                    result = new SnmpResult<string> { TypedResult = oi.ToString() };
                if (data is TimeTicks ticks)
                    result = new SnmpResult<uint> { TypedResult = ticks.ToUInt32() };

                // Printables (ASCII ranges) need to be returned as int[] because of how Dynamo doesn't always
                // use the actual byte[] type on return.
                if (data is OctetString os)
                {
                    // Example: bytes 0x68 0x69 become the string "hi", while bytes 0xC0 0xFF
                    // become the int array [192, 255].
                    if (os.GetRaw().IsAscii())
                        result = new SnmpResult<string> { TypedResult = os.ToString(Encoding.ASCII) };
                    else
                        result = new SnmpResult<int[]> { TypedResult = os.GetRaw().Select(x => (int)x).ToArray() };
                }

                // Default
                if (result == null) result = new SnmpResult<byte[]> { TypedResult = data.ToBytes() };

                // The request's own metadata is attached to every result, so the caller can tell
                // which request, OID and target the result answers.
                result.RequestType = SnmpRequestType;
                result.RequestedOid = RequestedOid;
                result.ResponseOid = responseOid;
                result.Target = Target;
                result.ResultType = data.TypeCode;

                ReceivedTask.SetResult(result);
            }

            /// <summary>
            /// Wraps the exception in an SnmpErrorResult, so ReceivedTask completes normally and
            /// callers inspect the result instead of catching an exception.
            /// </summary>
            public virtual void InvokeCallback(SnmpException exception)
            {
                ReceivedTask.SetResult(CreateErrorFromException(exception));
            }

            /// <summary>
            /// Returns false when the task was already completed, as happens when a reply and a
            /// timeout or send failure race.
            /// </summary>
            public virtual bool TryInvokeCallback(SnmpException exception)
            {
                return ReceivedTask.TrySetResult(CreateErrorFromException(exception));
            }

            private SnmpErrorResult CreateErrorFromException(SnmpException exception)
            {
                return new SnmpErrorResult
                {
                    Exception = exception,
                    RequestedOid = RequestedOid,
                    Target = Target,
                    RequestType = SnmpRequestType
                };
            }

            /// <summary>
            /// Faults ReceivedTask, so anyone awaiting it gets the exception thrown.
            /// </summary>
            public virtual void InvokeCallback(Exception exception)
            {
                ReceivedTask.SetException(exception);
            }

            internal SnmpRequestResult GetSnmpRequestResult()
            {
                return new SnmpRequestResult(SentTask.Task, ReceivedTask.Task);
            }

            /// <returns>true if request re-issued</returns>
            public bool Retry(PendingRequestCollection collection, RetryType retryType)
            {
                // Postfix decrement: with 2 retries the checks see 2 and then 1 and re-queue, then
                // see 0 and return false, so the request is sent at most three times. Because the
                // key does not change, TryAdd after a timeout finds the entry still present and
                // only signals the sender, while after a report the entry was removed and TryAdd
                // puts it back.
                switch (retryType)
                {
                    case RetryType.ResponseTimeout:
                        if (RemainingTimeoutRetries-- <= 0) return false;
                        Queued = DateTime.UtcNow;
                        break;
                    case RetryType.Snmpv3Report:
                        if (RemainingSnmpv3Retries-- <= 0) return false;
                        break;
                }

                SendStarted = null;
                _sent = null;
                collection.TryAdd(this);

                return true;
            }

            public override string ToString()
            {
                return $"seqId={PendingRequestId} msg={SnmpRequestType} oid={RequestedOid} target={Target.Target} snmpReqId={SnmpRequestId}";
            }
        }

        /// <summary>
        /// Thread-safe dictionary keyed by the target IPEndPoint text, a dash and the request Guid.
        /// Its AutoResetEvent is signalled on every add, remove, modify and clear.
        /// </summary>
        public class PendingRequestCollection : IEnumerable<PendingRequest>
        {
            protected ConcurrentDictionary<string, PendingRequest> Items { get; } = new ConcurrentDictionary<string, PendingRequest>();
            /// <summary>
            /// Auto-reset, so one signal wakes one Wait. Several changes made before the sender
            /// waits again still produce only one wake-up.
            /// </summary>
            private readonly AutoResetEvent ModifiedEvent = new AutoResetEvent(false);

            public IEnumerator<PendingRequest> GetEnumerator()
            {
                return Items.Values.GetEnumerator();

            }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return GetEnumerator();
            }

            public int Count => Items.Count;

            /// <summary>
            /// Counts started requests (SendStarted set), not only those marked Sent, so sends that
            /// are still running count against the concurrency limit.
            /// </summary>
            public int NumSent()
            {
                return Items.Count(x => x.Value?.SendStarted != null);
            }

            /// <summary>
            /// Snapshots the entries first, then orders by priority with the highest enum value
            /// first, and within a priority by the oldest Queued first.
            /// </summary>
            public IOrderedEnumerable<KeyValuePair<string, PendingRequest>> OrderBySendPriority()
            {
                return Items.Where(x => x.Value != null).ToList().OrderByDescending(p => p.Value.Priority).ThenBy(p => p.Value.Queued);
            }

            /// <summary>
            /// Returns false only when the cancellation handle is the signalled one. A timeout
            /// after SendInterval yields WaitTimeout, which is non-zero, so it also returns true.
            /// </summary>
            public bool Wait(CancellationToken cancellationToken)
            {
                // Used by sender to wait until something is queued, or cancellation is requested
                return (WaitHandle.WaitAny(new[] { cancellationToken.WaitHandle, ModifiedEvent }, SendInterval) != 0);
            }

            /// <summary>
            /// Builds the key from the request id lookup below, then removes that key. Returns null
            /// when there is no such entry.
            /// </summary>
            public PendingRequest TryRemove(IPEndPoint endpoint, string snmpRequestId)
            {
                return TryRemove(GetKeyBySnmpRequestId(endpoint, snmpRequestId));
            }

            public PendingRequest TryRemove(string key)
            {
                if (Items.TryRemove(key, out var removed) == false)
                    return null;

                ModifiedEvent.Set();
                return removed;
            }

            public bool TryModify(string key, Action<PendingRequest> modify)
            {
                if (Items.TryGetValue(key, out var found) == false)
                    return false;

                modify(found);
                ModifiedEvent.Set();
                return true;
            }

            public void Clear()
            {
                Items.Clear();
                ModifiedEvent.Set();
            }

            /// <summary>
            /// Searches all entries for the request id, whatever their target, and combines the
            /// found Guid with the given address. With no match the Guid part is empty, so the key
            /// ends in a bare dash and matches nothing.
            /// </summary>
            public string GetKeyBySnmpRequestId(IPEndPoint ip, string snmpRequestId)
            {
                var first = Items.FirstOrDefault(x => x.Value.SnmpRequestId == snmpRequestId);
                return string.Format("{0}-{1}", ip, first.Value?.PendingRequestId);
            }

            public string GetKeyByPendingRequestId(IPEndPoint ip, Guid pendingRequestId)
            {
                return string.Format("{0}-{1}", ip, pendingRequestId);
            }

            /// <summary>
            /// Signals even when the key already exists. Retry after a timeout relies on this to
            /// wake the sender for an entry that is still present.
            /// </summary>
            public bool TryAdd(PendingRequest pendingRequest)
            {
                bool added = Items.TryAdd(GetKeyByPendingRequestId(pendingRequest.Target.Target, pendingRequest.PendingRequestId), pendingRequest);
                ModifiedEvent.Set();
                return added;
            }

            /// <summary>
            /// Compares address bytes only, ignoring the port, and returns the target of the first
            /// matching pending request, or null when none matches.
            /// </summary>
            public SnmpEndpoint FindSnmpEndpointByIPEndpoint(IPEndPoint endpoint)
            {
                var remoteEndpointBytes = endpoint.Address.GetAddressBytes();

                return Items.FirstOrDefault(x => x.Value.Target.Target.Address.GetAddressBytes().SequenceEqual(remoteEndpointBytes)).Value?.Target;
            }

            /// <summary>
            /// Example: with maxPerTarget 2, target A has 1 started and 3 waiting, and target B has
            /// 2 started; A contributes its oldest waiting request and B nothing, then maxItems
            /// trims the total. Groups follow the position of each target's highest-ordered entry,
            /// but inside a group waiting requests are ordered by Queued alone.
            /// </summary>
            public List<KeyValuePair<string, PendingRequest>> GetNextToSend(int maxItems, int maxPerTarget)
            {
                // Per endpoint, if the number of outstanding sends is <= maxPerTarget, yield that endpoint's queue,
                // ordering pending items from each endpoint by queued date, lowest to highest. 

                var bySendable = OrderBySendPriority().GroupBy(pending => pending.Value.Target.Target)
                                                      .Select(pendingByTarget => new { pendingByTarget, maxForThisTarget = maxPerTarget - pendingByTarget.Count(x => x.Value.SendStarted != null) })
                                                      .Where(a => a.maxForThisTarget > 0)
                                                      .Select(a => new
                                                      {
                                                          a.pendingByTarget.Key,
                                                          toSend = a.pendingByTarget.Where(x => x.Value.SendStarted == null)
                                                                                    .OrderBy(x => x.Value.Queued)
                                                                                    .Take(a.maxForThisTarget)
                                                      })
                                                      .SelectMany(x => x.toSend);

                return bySendable.Take(maxItems).ToList();
            }

            /// <summary>
            /// Only sent requests expire; time spent waiting in the queue never counts against the
            /// timeout. Example: Sent at 10:00:00 with a 5 s Timeout expires on the first sweep
            /// after 10:00:05.
            /// </summary>
            public List<string> FindExpiringKeys()
            {
                var now = DateTime.UtcNow;

                return Items.Where(x => x.Value.Sent.HasValue && x.Value.Sent.Value.Add(x.Value.Timeout) < now).Select(x => x.Key).ToList();
            }

            /// <summary>
            /// Matches by SnmpEndpoint with ==, removes each match and returns what was removed.
            /// </summary>
            public List<PendingRequest> RemoveAllByEndpoint(SnmpEndpoint endpoint)
            {
                return Items.Where(x => x.Value.Target == endpoint).Select(x => TryRemove(x.Key)).ToList();
            }

            /// <summary>
            /// Matches the exact IPEndPoint, both address and port.
            /// </summary>
            public List<PendingRequest> RemoveAllByEndpoint(IPEndPoint endpoint)
            {
                return Items.Where(x => x.Value.Target.Target.Equals(endpoint)).Select(x => TryRemove(x.Key)).ToList();
            }
        }

        /// <summary>
        /// Reads the live collection, or a filter over it, on every property access. Two properties
        /// read one after another can therefore disagree while requests come and go.
        /// </summary>
        public class SnmpStats : ISnmpStats
        {
            private readonly IEnumerable<PendingRequest> _pendingRequests;

            public SnmpStats(AsyncSnmp snmp) : this(snmp.PendingRequests)
            {
            }

            private SnmpStats(IEnumerable<PendingRequest> pendingRequests)
            {
                _pendingRequests = pendingRequests;
            }

            public int Total => _pendingRequests.Count();
            /// <summary>
            /// Counts Sent, unlike NumSent, which counts SendStarted. A request whose send is still
            /// running counts as Queued here.
            /// </summary>
            public int Sent => _pendingRequests.Count(x => x.Sent != null);
            public int Queued => _pendingRequests.Count(x => x.Sent == null);

            /// <summary>
            /// Age of the most recently queued request. Returns TimeSpan.Zero when nothing is
            /// pending.
            /// </summary>
            public TimeSpan Newest
            {
                get
                {
                    if (_pendingRequests.Any() == false) return TimeSpan.Zero;
                    var now = DateTime.UtcNow;
                    return now.Subtract(_pendingRequests.Max(x => x.Queued));
                }
            }

            /// <summary>
            /// Age of the earliest queued request. Timeout retries reset Queued, so a retried
            /// request looks younger than when it was first queued.
            /// </summary>
            public TimeSpan Oldest
            {
                get
                {
                    if (_pendingRequests.Any() == false) return TimeSpan.Zero;
                    var now = DateTime.UtcNow;
                    return now.Subtract(_pendingRequests.Min(x => x.Queued));
                }
            }

            public SnmpStats ByPriority(SnmpQueuePriority priority)
            {
                return new SnmpStats(_pendingRequests.Where(p => p.Priority == priority));
            }

            public SnmpStats ByPriority(params SnmpQueuePriority[] priority)
            {
                return new SnmpStats(_pendingRequests.Where(p => priority.Contains(p.Priority)));
            }

            /// <summary>
            /// Without showEmpty, only priorities that currently have requests appear. With it,
            /// every SnmpQueuePriority value appears, possibly with Total 0.
            /// </summary>
            public Dictionary<SnmpQueuePriority, SnmpStats> ByPriority(bool showEmpty = false)
            {
                if (showEmpty == false)
                {
                    return _pendingRequests.GroupBy(p => p.Priority)
                                           .ToDictionary(x => x.Key, x => new SnmpStats(x));
                }

                return TypeHelperExtensions.GetEnumValues<SnmpQueuePriority>()
                                      .ToDictionary(x => x, ByPriority);
            }

            /// <summary>
            /// Produces one entry per priority present, joined by "; ". Example: "Scan: 2 sent of 5
            /// queued (age: 0.5 to 3.1s)".
            /// </summary>
            public override string ToString()
            {
                if (_pendingRequests.Any() == false)
                    return "0 queued";

                return ByPriority()
                    .Select(x => $"{x.Key}: {x.Value.Sent} sent of {x.Value.Total} queued (age: {Math.Round(x.Value.Newest.TotalSeconds, 2)} to {Math.Round(x.Value.Oldest.TotalSeconds, 2)}s)")
                    .Join("; ");
            }
        }
    }
}

/*
 * Sends heartbeat packets to the hub at a clamped interval while connected, and publishes a
 * reconnect request when a heartbeat gets a non-Ack result or no answer in time; it also answers
 * hub requests for missing data by republishing a device's stored values. Bus subscriptions set up
 * in the constructor update IsConnected and signal ConnectionChanged. The loop started by
 * StartInternal waits on that signal, the exit token, the ping interval and a per-packet response
 * event. The heartbeat callback sets that event once the result is handled. Missing-data requests
 * are handled apart from the loop, in the bus subscription.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine
{
    public class HubHeartbeatController
        : BaseController
    {
        /// <summary>
        /// Delegates to the internal constructor, passing null for the logger.
        /// </summary>
        public HubHeartbeatController(
            ApplicationExitingToken token,
            MessageBus bus,
            DeviceRepository deviceRepository,
            IIxmebexConfig currentConfig) : this(token, bus, deviceRepository, currentConfig, null)
        {
        }

        /// <summary>
        /// Lower bound for the ping interval: a configured value of 5 seconds becomes 15 seconds.
        /// </summary>
        private TimeSpan PingIntervalMinimum { get; } = 15.Seconds();

        /// <summary>
        /// Upper bound for the ping interval: a configured 3600 seconds becomes 600 seconds.
        /// </summary>
        private TimeSpan PingIntervalMaximum { get; } = 10.Minutes();

        /// <summary>
        /// Auto-reset, so each Set releases one wait and then clears; the loop sees each connect or
        /// disconnect once.
        /// </summary>
        private AsyncAutoResetEvent ConnectionChanged { get; } = new AsyncAutoResetEvent();

        internal HubHeartbeatController(
            ApplicationExitingToken token,
            MessageBus bus,
            DeviceRepository deviceRepository,
            IIxmebexConfig currentConfig,
            NLog.Logger logger) : base(token, bus, logger)
        {
            this.DeviceRepo = deviceRepository;
            this.CurrentConfig = currentConfig;

            // Hub connection and disconnection messages are the only writers of IsConnected, which
            // the heartbeat loop reads.
            this.Bus.Subscribe<IIxmebexHubConnection>(connection =>
            {
                this.IsConnected = true;
                this.ConnectionChanged.Set();
            });

            this.Bus.Subscribe<IxmebexHubDisconnected>(connection =>
            {
                this.IsConnected = false;
                this.ConnectionChanged.Set();
            });

            this.Bus.Subscribe<MissingIxmebexValues>(this.HandleMissingDataRequest);
        }

        public override string LoggerName => @"HubHeartbeat";

        private DeviceRepository DeviceRepo { get; }

        private IIxmebexConfig CurrentConfig { get; }

        private bool IsConnected { get; set; }

        protected override Task StartInternal()
        {
            this.RunTask(
                @"HubHeartbeat",
                async () =>
                {
                    // Nothing is sent until the first connection change or exit, so the loop never
                    // starts with a stale IsConnected.
                    await this.ConnectionChanged.Or(this.ApplicationExiting).WaitAsync().ConfigureAwait(false);

                    // Covers every send attempt with its ack wait and resend delay, plus 10
                    // seconds of slack; for instance 5 s ack, 1 s delay and 3 attempts give 18 s,
                    // then 28 s.
                    TimeSpan timeout = ((IxmebexHubConnection.ServerAckTimeout.TotalMilliseconds + IxmebexHubConnection.ResendDelay.TotalMilliseconds) * IxmebexHubConnection.MaxIndividualSendAttempts).Milliseconds();
                    timeout += 10.Seconds();

                    while (!this.ApplicationExiting.IsCancellationRequested)
                    {
                        // Recomputed on every pass, so a changed ServerPingInterval takes effect
                        // on the next heartbeat, still clamped to 15 s to 10 min.
                        TimeSpan interval = (this.CurrentConfig.ServerPingInterval ?? DefaultIxmebexConfig.ServerPingInterval).Seconds().MinimumValue(this.PingIntervalMinimum).MaximumValue(this.PingIntervalMaximum);

                        // Wait to send the next heartbeat signal
                        object signal = await this.ApplicationExiting.Or(this.ConnectionChanged).Or(interval).WaitAsync().ConfigureAwait(false);

                        if (this.ApplicationExiting.IsCancellationRequested)
                        {
                            break;
                        }

                        // A connection change restarts the wait so a full interval passes after
                        // connecting; while disconnected the loop keeps waiting and sends nothing.
                        if (signal == this.ConnectionChanged || !this.IsConnected)
                        {
                            continue;
                        }

                        // Prepare heartbeat packet
                        EdgeHeartbeatPacket packet = new EdgeHeartbeatPacket
                        {
                            CurrentTime = DateTimeOffset.Now,
                            ServerPingInterval = (int)interval.TotalSeconds
                        };

                        this.Logger.Debug(
                            () => $"Sending heartbeat to Hub (Timestamp={packet.CurrentTime.ToUnixTimestamp()})");

                        // A new event for each heartbeat, so a late callback from an earlier
                        // packet cannot end the wait for this one.
                        AsyncManualResetEvent responseReceived = new AsyncManualResetEvent();

                        // Reports the result together with the elapsed time since the packet's
                        // timestamp. Any result other than Ack publishes a reconnect request
                        // before the wait is released.
                        async void ResponseCallback(IxmebexHubConnection.HubSendResult result)
                        {
                            double rtt = DateTimeOffset.UtcNow.Subtract(packet.CurrentTime).TotalMilliseconds;

                            if (result == IxmebexHubConnection.HubSendResult.Ack)
                            {
                                this.Logger.Info(() => $"Heartbeat {result} (Duration={rtt}ms Timestamp={packet.CurrentTime.ToUnixTimestamp()})");
                            }
                            else
                            {
                                this.Logger.Warn($"Heartbeat {result} (Duration={rtt}ms Timestamp={packet.CurrentTime.ToUnixTimestamp()})");

                                await this.Bus
                                    .Publish(new ReconnectToServerRequest(DisconnectReasonCode.ConnectionTimeout, "Heartbeat timeout"))
                                    .ConfigureAwait(false);
                            }

                            responseReceived.Set();
                        }

                        // Send heartbeat packet
                        await this.Bus.Publish(new EdgeHeartbeatPacketWrapper
                        {
                            Packet = packet,
                            Callback = ResponseCallback
                        }).ConfigureAwait(false);

                        // Wait for response
                        object responseSignal = await this.ApplicationExiting
                            .Or(this.ConnectionChanged)
                            .Or(timeout)
                            .Or(responseReceived).WaitAsync().ConfigureAwait(false);

                        // Exit always wins over any other signal that completed the wait.
                        if (this.ApplicationExiting.IsCancellationRequested)
                        {
                            break;
                        }

                        // The response is dropped without a reconnect, because the connection it
                        // was sent on is already replaced or gone.
                        if (responseSignal == this.ConnectionChanged)
                        {
                            this.Logger.Warn($"Connection changed, ignoring previous Heartbeat (Timestamp={packet.CurrentTime.ToUnixTimestamp()})");
                        }
                        else if (responseSignal is TimeSpan)
                        {
                            // No callback arrived within the full retry window, so the connection
                            // is treated as timed out and a reconnect is requested.
                            this.Logger.Warn($"Heartbeat response timeout (Duration={DateTimeOffset.UtcNow.Subtract(packet.CurrentTime).TotalMilliseconds}ms Timestamp={packet.CurrentTime.ToUnixTimestamp()})");

                            await this.Bus
                                .Publish(new ReconnectToServerRequest(DisconnectReasonCode.ConnectionTimeout, "Heartbeat response timeout"))
                                .ConfigureAwait(false);

                            continue;
                        }
                    }
                });

            // Returns at once; the heartbeat loop keeps running in the task started by RunTask.
            return Task.FromResult(true);
        }

        /// <summary>
        /// Looks up the device by the request's IP address and groups each requested value's data
        /// by scan interval. It then publishes one DataValuePacket per interval. A malformed IP
        /// makes IPAddress.Parse throw, which the catch below logs; an unknown device only logs a
        /// warning.
        /// </summary>
        private void HandleMissingDataRequest(MissingIxmebexValues request)
        {
            try
            {
                var device = this.DeviceRepo.Get(IPAddress.Parse(request.DeviceIpAddress));

                if (device == null)
                {
                    this.Logger.Warn("Hub asked for missing data on device-" + request.DeviceIpAddress +
                             " however, a device on that IP cannot be found.");
                    return;
                }

                var returnValues = new ConcurrentDictionary<ScanIntervals, System.Collections.Generic.List<DataValue>>();

                foreach (var missing in request.MissingData)
                {
                    // Takes the first entry for the scan instruction that has at least one value
                    // not typed SnmpError. All values of that entry are then copied, whatever
                    // their types.
                    var valueInQuestion = device.Data.FirstOrDefault(y => y.ScanInstructionId == missing.Key && y.Value.Any(x => x.DataType != "SnmpError"));

                    if (valueInQuestion?.Value == null)
                        continue;

                    // An entry listed under several scan intervals is added to the list of each
                    // one; for example, an entry with two interval types ends up in two packets.
                    foreach (
                        var interval in
                            valueInQuestion.ScanIntervalTypes.Split())
                        returnValues.AddOrUpdate(interval,
                            a =>
                                valueInQuestion.Value.Select(x => new DataValue(valueInQuestion.ScanInstructionId, x.Data, x.DataType, valueInQuestion.LastUpdated))
                                    .ToList(),
                            (a, existing) =>
                            {
                                // A later entry for an interval that already has a list is
                                // appended to it, so one packet carries the values of every
                                // matching instruction.
                                existing.AddRange(valueInQuestion.Value.Select(x => new DataValue(valueInQuestion.ScanInstructionId, x.Data, x.DataType, valueInQuestion.LastUpdated))
                                    .ToList());
                                return existing;
                            });
                }

                foreach (var key in returnValues.Keys)
                {
                    // Sent for each interval key, stamped with the device's server id; the
                    // returned task is not awaited.
                    this.Bus.Publish(
                        new DataValuePacket()
                        {
                            ServerDeviceId = device.ServerDeviceId,
                            Interval = key,
                            DataValues = returnValues[key]
                        });
                }
            }
            catch (Exception e)
            {
                // Any failure ends the whole request, and packets already published for earlier
                // intervals stay sent.
                this.Logger.Error(e, "Error while processing a request to send up missing data from Hub. Request resulted in " + e.Message);
            }
        }
    }
}

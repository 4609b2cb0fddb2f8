/*
 * Keeps one SignalR connection between the edge engine and the central hub, turns hub calls into
 * messages on the message bus, and sends the engine's own calls back up through a throttled,
 * retrying queue. The constructor wires every connection event and server method once.
 * ConnectAndHandshake then starts the connection, sends a signed handshake when it connects, and
 * waits for the reply, a disconnect, a timeout or cancellation. Only after a successful handshake
 * does StartSendTask create the send queue, so the public send methods fail until then. Later
 * connection state changes pause the queue, by setting its concurrency to zero, and resume it by
 * resetting the limit.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Client.Transports;
using Newtonsoft.Json;
using NLog;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using Microsoft.AspNet.SignalR.Client;
using ConnectionState = Microsoft.AspNet.SignalR.Client.ConnectionState;
using System.Collections;

namespace IXMEBEX.Edge.Engine
{
    public class IxmebexHubConnection : IDisposable, IIxmebexHubConnection
    {
        private readonly Logger logger;
        /// <summary>
        /// Shared by all instances, so each new connection gets the next number, starting at 1,
        /// which tags its log lines and message ids.
        /// </summary>
        private static long _instanceCounter;
        public long InstanceCounter { get; } = Interlocked.Increment(ref _instanceCounter);
        /// <summary>
        /// Per-instance sequence read by GetNextMessageId; incremented atomically because calls can
        /// be queued from several threads.
        /// </summary>
        private long _messageCounter;
        /// <summary>
        /// How long one hub invoke may wait for the server's reply before HubInvoke reports it as
        /// Timeout.
        /// </summary>
        public static TimeSpan ServerAckTimeout { get; } = 10.Seconds();
        public static TimeSpan ResendDelay { get; } = 5.Seconds();
        /// <summary>
        /// Compared with an attempt count that is raised before each send, so a message that keeps
        /// failing is sent four times before it is given up.
        /// </summary>
        public static int MaxIndividualSendAttempts { get; } = 3;
        /// <summary>
        /// Concurrency the send queue gets when it is created and again on every resume, which
        /// undoes any throttling done while errors occurred.
        /// </summary>
        public static int InitialMaxConcurrentClientToServerMessages { get; } = 10;
        /// <summary>
        /// Floor for the error throttling, so failures alone never drop sending to zero; only
        /// PauseSendQueue sets zero.
        /// </summary>
        public static int MinimumConcurrentClientToServerMessages { get; } = 1;
        /// <summary>
        /// Set again on every StateChanged event.
        /// </summary>
        public DateTimeOffset LastConnectionStateChange { get; private set; } = DateTimeOffset.Now;
        /// <summary>
        /// Hubs reporting an older parseable version are disconnected instead of being allowed to
        /// reconnect; see IsVersionReconnectIncompatible.
        /// </summary>
        protected static Version MinHubAllowReconnectVersion { get; } = Version.Parse("3.10.1");
        protected ISignalRHubConnectionWrapper SignalRHub { get; }
        protected ISignalRHubProxyWrapper IxmebexHub { get; }
        protected IIxmebexConfig Config { get; }
        public IxmebexHostInfo IxmebexHostInfo { get; }
        /// <summary>
        /// Set whenever data arrives and on reconnect; only used to say how long ago the last
        /// message came when the connection is reported slow.
        /// </summary>
        public DateTime? LastMessageReceived { get; set; }

        public CookieContainer ConnectionCookieContainer => SignalRHub?.CookieContainer;

        public IxmebexHubServerUri Url { get; }

        public bool IsDisconnected => SignalRHub.State == ConnectionState.Disconnected;
        public DateTimeOffset? LastReconnected { get; set; }
        public TransportMethod? Transport => SignalRHub?.TransportMethod();
        /// <summary>
        /// True when the config has a PIN but no shared key yet.
        /// </summary>
        protected bool PendingActivation => string.IsNullOrWhiteSpace(Config.SharedKey) && !string.IsNullOrWhiteSpace(Config.Pin);
        /// <summary>
        /// Guards every change to the send queue's MaxConcurrent so pausing, resuming and
        /// throttling cannot overwrite each other halfway.
        /// </summary>
        private readonly object _sendQueueMaxConcurrentLock = new object();
        /// <summary>
        /// Created by StartSendTask; cancelled on disconnect, which makes pending retries complete
        /// as Disconnected instead of being re-added.
        /// </summary>
        protected CancellationTokenSource SendTaskCancellation { get; set; }
        private DisconnectReasonCode? disconnectionReason;

        /// <summary>
        /// Reads back the stored reason only while the connection is disconnected; in any other
        /// state it yields null, even though the stored value stays.
        /// </summary>
        public DisconnectReasonCode? DisconnectionReason
        {
            get => ConnectionState == ConnectionState.Disconnected
                ? disconnectionReason
                : null;
            set => disconnectionReason = value;
        }
        public string ServerVersion { get; set; }
        public Uri ServerConfigUrl { get; set; }

        /// <summary>
        /// Carries the reason code that ConnectAndHandshake passes to Disconnect when a connection
        /// attempt fails.
        /// </summary>
        public class HubConnectionException : Exception
        {
            public DisconnectReasonCode DisconnectReason { get; } = DisconnectReasonCode.ConnectionError;

            /// <summary>
            /// Takes the message and code from a failed handshake reply, falling back to
            /// ConnectionError when the server sent no code.
            /// </summary>
            public HubConnectionException(HandshakeResponse handshakeResponse) :
                base("Server returned: " + handshakeResponse.ErrorMessage)
            {
                DisconnectReason = handshakeResponse.DisconnectReason ?? DisconnectReasonCode.ConnectionError;
            }

            public HubConnectionException(string message, DisconnectReasonCode? code = null) : base(message)
            {
                DisconnectReason = code ?? DisconnectReasonCode.ConnectionError;
            }

            /// <summary>
            /// Leaves DisconnectReason at its ConnectionError default.
            /// </summary>
            public HubConnectionException(string message, Exception innerException) : base(message, innerException)
            {

            }
        }

        /// <summary>
        /// One queued call to a hub method; the queue orders it by Priority and the caller awaits
        /// TaskResult for its final outcome.
        /// </summary>
        protected class ClientToServerMessage
        {
            public ClientToServerMessage(string messageId, string method, object[] parameters, int priority = 0)
            {
                MessageId = messageId;
                Method = method;
                Parameters = parameters;
                Priority = priority;
                Queued = DateTimeOffset.Now;
            }

            public string MessageId { get; }
            public string Method { get; }
            public object[] Parameters { get; }
            public int Priority { get; }
            public DateTimeOffset Queued { get; }

            /// <summary>
            /// Counts sends, not retries: it is raised each time the item is actually invoked,
            /// including sends after a disconnect.
            /// </summary>
            private int _numAttempts;
            public int NumAttempts => _numAttempts;
            public void IncrementAttempts() => Interlocked.Increment(ref _numAttempts);

            /// <summary>
            /// TaskCompletionSource.SetResult throws when the task is already complete, so each
            /// message must be given exactly one final result.
            /// </summary>
            private readonly TaskCompletionSource<HubSendResult> _result = new TaskCompletionSource<HubSendResult>();
            public Task<HubSendResult> TaskResult => _result.Task;

            public void SetResult(HubSendResult result) => _result.SetResult(result);

            public override string ToString() => MessageId;
        }

        /// <summary>
        /// Builds the SignalR connection and proxy and registers every handler here, so nothing is
        /// sent until ConnectAndHandshake is called.
        /// </summary>
        public IxmebexHubConnection(IIxmebexConfig config,
            IxmebexHostInfo ixmebexHostInfo,
            IWebProxy proxy,
            MessageBus bus,
            ISignalRHubConnectionFactory hubConnectionFactory, Logger log = null)
        {
            Config = config;
            IxmebexHostInfo = ixmebexHostInfo;
            LastReconnected = null;
            // Falls back to a logger named Hub when none is given.
            logger = log ?? LogManager.GetLogger("Hub");
            // Trace setting comes from the config, or the default config when unset; it picks both
            // SignalR's trace level and the log level of its writer.
            var useTracing = config.Trace ?? DefaultIxmebexConfig.Trace;

            // Every connection gets a new, empty cookie container, so cookies are not shared
            // between instances.
            SignalRHub = hubConnectionFactory.Create(config.ForceServer, useTracing ? TraceLevels.All : TraceLevels.StateChanges, new NLogTextWriter(logger, useTracing ? LogLevel.Trace : LogLevel.Debug), SignalRDefaults.JsonSerializer, proxy, new CookieContainer());
            Url = new IxmebexHubServerUri(SignalRHub.Url);
            logger.Debug("Created " + InstanceLogDetail);
            //Headers are sent from client to server
            SignalRHub.Headers.Set(new PulseConnectionHeaders
            {
                Version = EdgeEngine.Version,
                OS = ixmebexHostInfo.Environment.OS,
                EdgeId = config.EdgeId
            });
            // The handlers below run on SignalR's threads for the life of the connection, not only
            // during ConnectAndHandshake.
            SignalRHub.Closed += () =>
            {
                logger.Debug("Hub Disconnected " + InstanceLogDetail);
            };
            // An error within one minute after a reconnect is taken as a failed reconnect, and the
            // connection is stopped at once with a zero timeout.
            SignalRHub.Error += (exception) =>
            {
                logger.Error("Error: " + exception.GetMessages() + " " + InstanceLogDetail);
                logger.Trace("Error: " + exception + " " + InstanceLogDetail);
                // LastReconnected is set from UtcNow in the Connected case, so both sides of the
                // subtraction use the same clock.
                if (LastReconnected != null && (DateTimeOffset.UtcNow - LastReconnected) <= TimeSpanExtensions.Minutes(1))
                {
                    logger.Debug("Forcing a disconnect, reconnection failed. " + InstanceLogDetail);
                    Disconnect(DisconnectReasonCode.ConnectionError, TimeSpanExtensions.Seconds(0));
                }
            };
            // Only logs; for example, if the last data came 2500 ms ago the warning includes "Last
            // message 2,500ms ago".
            SignalRHub.ConnectionSlow += () =>
            {
                var lastMessageTxt = LastMessageReceived == null ? string.Empty : $"Last message {DateTime.Now.Subtract(LastMessageReceived.Value).TotalMilliseconds:n0}ms ago. ";
                logger.Warn($"Connection to {SignalRHub.Url} ({SignalRHub.Transport.Name}) is slow. {lastMessageTxt}{InstanceLogDetail}");
            };
            // Order matters: subscribers see the change first, then the reconnect check may stop
            // the connection, and only then does the queue get paused or resumed.
            SignalRHub.StateChanged += change =>
            {
                logger.Debug($"Connection State Changed: {change.OldState} -> {change.NewState} {InstanceLogDetail}");
                LastConnectionStateChange = DateTimeOffset.Now;

                // A failing subscriber is logged and swallowed so it cannot stop the state
                // handling below.
                try
                {
                    OnStateChanged?.Invoke(this, change);
                }
                catch (Exception e)
                {
                    logger.Error("OnStateChanged: " + e.GetBaseException().Message);
                    logger.Debug(e);
                }

                // A hub version such as 3.9.0 is below 3.10.1, so a reconnect to it is turned into
                // a disconnect; the switch below is skipped for this change.
                if (change.NewState == ConnectionState.Reconnecting && IsVersionReconnectIncompatible(ServerVersion))
                {
                    logger.Warn($"Disconnecting from {SignalRHub.Url} {ServerVersion} because reconnect not compatible with Hub " +
                                 $"version older than {MinHubAllowReconnectVersion} {InstanceLogDetail}");
                    Disconnect(DisconnectReasonCode.ReconnectionAttemptOccurred);
                    return;
                }

                switch (change.NewState)
                {
                    case ConnectionState.Connected:
                        // Only a return from Reconnecting counts as a reconnect; that time feeds
                        // the one-minute check in the Error handler.
                        if (change.OldState == ConnectionState.Reconnecting)
                        {
                            LastReconnected = DateTimeOffset.UtcNow;
                            // Reset so a slow-connection warning right after the reconnect does
                            // not report the time before the outage.
                            LastMessageReceived = DateTime.Now;
                            logger.Info($"Reconnected to {SignalRHub.Url} using {SignalRHub.Transport.Name} {InstanceLogDetail}");
                        }
                        else
                        {
                            logger.Info($"Connected to {SignalRHub.Url} using {SignalRHub.Transport.Name} {InstanceLogDetail}");
                        }

                        LogCurrentCookies(LogLevel.Debug);
                        try
                        {
                            // ConnectAndHandshake hooks this event to send the handshake, so it
                            // must run before the queue resumes.
                            OnConnected?.Invoke(this, SignalRHub.ConnectionId);
                        }
                        catch (Exception e)
                        {
                            logger.Error("OnConnected: " + e.GetBaseException().Message);
                            logger.Debug(e);
                        }

                        // Does nothing until StartSendTask has created the queue.
                        ResumeSendQueue();
                        break;
                    case ConnectionState.Disconnected:
                        logger.Warn($"Disconnected (LastError = {SignalRHub.LastError?.Message ?? "Unknown"}) {InstanceLogDetail}");
                        // Paused before OnDisconnected runs, so no queued message starts on a dead
                        // connection while subscribers react.
                        PauseSendQueue();
                        try
                        {
                            OnDisconnected?.Invoke(this, SignalRHub.ConnectionId);
                        }
                        catch (Exception e)
                        {
                            logger.Error("OnDisconnected: " + e.GetBaseException().Message);
                            logger.Debug(e);
                        }

                        break;
                    // While reconnecting or connecting, messages stay queued rather than being
                    // sent into a connection that cannot carry them.
                    case ConnectionState.Reconnecting:
                        logger.Info($"Reconnecting to {SignalRHub.Url}  {InstanceLogDetail}..");

                        PauseSendQueue();
                        break;
                    case ConnectionState.Connecting:
                        logger.Info($"Connecting to {SignalRHub.Url} {InstanceLogDetail}..");
                        PauseSendQueue();
                        break;
                }
            };
            // Raw incoming payloads; whitespace is stripped and the text is cut to 500 characters
            // only for trace logging.
            SignalRHub.ReceivedData += s =>
            {
                LastMessageReceived = DateTime.Now;
                if (logger.IsTraceEnabled)
                {
                    logger.Trace($"Received {s.Length}B: {CompactString(s, 500)} {InstanceLogDetail}");
                }
            };
            // The proxy name must match the hub's name on the server; every On and Invoke below
            // goes through it.
            IxmebexHub = SignalRHub.CreateHubProxy("IxmebexHub");

            // Server events
            //Simple message to be logged on client (log level)
            IxmebexHub.On<string>("LogMessage", (message) =>
            {
                logger.Info($"Received LogMessage from server {InstanceLogDetail}: {message}");
            });

            //We have been rejected from server, download new shared key
            IxmebexHub.On<string>("Disconnect", (reason) =>
            {
                // The reason text is only logged; the stop is recorded with the Unknown code.
                logger.Warn("Server has rejected connection, reason: " + reason + " " + InstanceLogDetail);
                Disconnect(DisconnectReasonCode.Unknown);
            });

            // Unlike Disconnect, this keeps the server's code, which DisconnectionReason then
            // reports.
            IxmebexHub.On<DisconnectReasonCode, string>("DisconnectWithCode", (code, reason) =>
            {
                logger.Warn($"Server has signaled for disconnect with code: {code.ToString()}. Reason: {reason} {InstanceLogDetail}");
                Disconnect(code);
            });

            // Only raises OnHandshakeResponse; ConnectAndHandshake subscribes to it while a
            // connection attempt is running.
            IxmebexHub.On<HandshakeResponse>("HandshakeResponse", x =>
            {
                try
                {
                    OnHandshakeResponse?.Invoke(this, x);
                }
                catch (Exception e)
                {
                    logger.Error("OnHandshakeResponse: " + e.GetBaseException().Message);
                    logger.Debug(e);
                }

            });

            // Most server requests below just log and hand the payload to the message bus; the bus
            // subscribers do the work.
            IxmebexHub.On<DeviceScanInstructions>("DeviceScanInstructions", async x =>
            {
                logger.Info(
                    $"Received scan definition to monitor {x.Scan.Length} values on {x.KeyOrIp} (deviceid {x.ServerDeviceId})");
                await bus.Publish(x).ConfigureAwait(false);
            });

            // The instruction count is formatted only when debug logging is on, because the
            // message is built by a lambda.
            IxmebexHub.On<string, IEnumerable<ScanInstruction>>("DiscoverSingle", async (keyOrIpaddress, instructions) =>
            {
                logger.Debug(() =>
                    $"Received DiscoverSingle for {keyOrIpaddress} with {instructions.Count()} instructions");

                await bus.Publish(new DiscoverSingleRequest
                {
                    KeyOrIPAddress = keyOrIpaddress,
                    ScanInstructions = instructions,
                }).ConfigureAwait(false);
            });

            IxmebexHub.On<ScanConfig>("UpdateConfig", async (scanConfig) =>
            {
                // Logged through the censored summary, while the full configuration goes to the
                // bus.
                logger.Info("Received new scan configuration from server:" + Environment.NewLine + scanConfig.ToCensoredDisplaySummary());

                await bus.Publish(scanConfig).ConfigureAwait(false);
            });

            IxmebexHub.On<IxmebexConfigRoot>("UpdateConfigRoot", async (configRoot) =>
            {
                var displaySummary = configRoot.ToDisplaySummary();
                // An empty summary is not logged, but the configuration is still published.
                if (!displaySummary.IsNullOrWhiteSpace())
                {
                    logger.Info("Received configuration from server:" + Environment.NewLine + displaySummary);
                }

                await bus.Publish(configRoot).ConfigureAwait(false);
            });

            IxmebexHub.On("QueryLogFiles", async () =>
            {
                logger.Info("Received a request to send up local list of available logs.");

                await bus.Publish(new FileListRequest()).ConfigureAwait(false);
            });

            // The server sends the id it uses for this edge; it is passed on so the reply can be
            // matched.
            IxmebexHub.On<string, string>("FetchLogFile", async (ixmebexId, filename) =>
            {
                logger.Info("Received a request for log file: " + filename);
                await bus.Publish(new FileRequest
                {
                    FileName = filename,
                    FileType = PulseFileType.Log,
                    ServerIxmebexId = ixmebexId,
                }).ConfigureAwait(false);
            });

            IxmebexHub.On<HpJamcRegistrationRequest>("InstallHpSds", async (jamRegistrationRequest) =>
            {
                logger.Info("Received a HP SDS JAM registration request from Server. ");
                await bus.Publish(jamRegistrationRequest);
            });

            IxmebexHub.On("UninstallHpSds", async () =>
            {
                logger.Info("Received a HP SDS JAM uninstallation request from Server.");

                await bus.Publish(new HpJamcUninstallRequest()).ConfigureAwait(false);
            });

            // Heartbeats with no missing values are only logged; otherwise the list of values the
            // hub lacks is published so they are sent again.
            IxmebexHub.On<HubHeartbeatPacket>("HubHeartbeat", async (heartbeat) =>
            {
                logger.Debug("Received a heartbeat from hub.");
                if (heartbeat.MissingIxmebexValues != null)
                {
                    logger.Warn("Hub has requested values it believes to be missing be resent up.");
                    await bus.Publish(heartbeat.MissingIxmebexValues).ConfigureAwait(false);
                }
            });

            IxmebexHub.On<AdhocScanRequest>("AdhocScan", async (deviceRequest) =>
            {
                logger.Debug($"Received a AdhocScanRequest from hub. {deviceRequest}");
                await bus.Publish(deviceRequest).ConfigureAwait(false);
            });

            IxmebexHub.On<ManagedSoftwareUninstallRequest>("UninstallManagedSoftware", async (uninstallRequest) =>
            {
                logger.Debug($"Received a uninstall managed software from hub. {uninstallRequest}");
                await bus.Publish(uninstallRequest).ConfigureAwait(false);
            });

            IxmebexHub.On<RemoteDeviceAdminSession>("RemoteDeviceAdmin", async (beamRequest) =>
            {
                logger.Debug($"Received a RemoteDeviceAdminRequest from hub. {beamRequest}");
                await bus.Publish(beamRequest).ConfigureAwait(false);
            });

            IxmebexHub.On<RemoteWebUiSession>("RemoteWebUi", async (beamRequest) =>
            {
                logger.Debug($"Received a RemoteWebUiSession Request from hub. {beamRequest}");
                await bus.Publish(beamRequest).ConfigureAwait(false);
            });
        }
        /// <summary>
        /// For example, "a b\nc" becomes "abc"; longer results are cut with an ellipsis; null stays
        /// null.
        /// </summary>
        public static string CompactString(string input, int maxChars)
        {
            if (input == null) return null;
            return input.RegexReplace("\\s", "").Truncate(maxChars, "…");
        }
        /// <summary>
        /// An unparseable or null version returns false, so unknown hubs may reconnect; Version
        /// compares numerically, so 3.9 counts as older than 3.10.1.
        /// </summary>
        public static bool IsVersionReconnectIncompatible(string serverVersion)
        {
            return Version.TryParse(serverVersion, out var serverVersionObj) &&
                   serverVersionObj < MinHubAllowReconnectVersion;
        }

        /// <summary>
        /// Gives "url (State via transport)" when a transport is chosen, otherwise "url (State,
        /// connection N)".
        /// </summary>
        public override string ToString()
        {
            return $"{SignalRHub.Url} ({SignalRHub.State}" +
                   (SignalRHub.Transport != null ? $" via {SignalRHub.Transport.Name})" : $", connection {InstanceCounter})");
        }

        /// <summary>
        /// The stop runs on its own task and is not awaited, so the connection may still be
        /// stopping when the hub object is disposed.
        /// </summary>
        public void Dispose()
        {
            logger.Debug("Dispose() invoked " + InstanceLogDetail);
            Disconnect(DisconnectReasonCode.ShuttingDown);
            // Cancelling first makes pending retries complete their messages as Disconnected
            // rather than adding them back to the queue.
            SendTaskCancellation?.Cancel();
            SendTaskCancellation?.Dispose();
            SignalRHub?.Dispose();
        }

        public event EventHandler<string> OnConnected;
        public event EventHandler<string> OnDisconnected;
        public event EventHandler<HandshakeResponse> OnHandshakeResponse;
        public event EventHandler<StateChange> OnStateChanged;

        /// <summary>
        /// Read live from SignalR, unlike LastConnectionStateChange, which is only the time of the
        /// last change event.
        /// </summary>
        public ConnectionState ConnectionState => SignalRHub.State;
        public string ConnectionId => SignalRHub.ConnectionId;
        /// <summary>
        /// Example: instance 3 with connection id abc gives "(connection 3, id: abc)"; without an
        /// id only "(connection 3)".
        /// </summary>
        public string InstanceLogDetail
            => $"(connection {InstanceCounter}{SignalRHub.ConnectionId.IfNotNullOrEmpty(x => ", id: " + x)})";

        public enum TransportMethod
        {
            Auto,
            WebSocket,
            LongPolling,
            ServerSentEvents
        }

        /// <summary>
        /// Cookies are looked up for the scheme, host and port of the hub URL; any failure while
        /// reading or logging them is ignored.
        /// </summary>
        private void LogCurrentCookies(LogLevel logLevel)
        {
            try
            {
                var colCookies
                    = ConnectionCookieContainer.GetCookies(new Uri(new Uri(SignalRHub.Url).GetLeftPart(UriPartial.Authority)));
                if (colCookies == null) return;
                logger.Log(logLevel,
                    $"Cookies {InstanceLogDetail}: " +
                    colCookies.Cast<Cookie>().Select(cookie => $"\n * {cookie}").Join(""));
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Uses the configured transport when one is set, otherwise lets SignalR choose.
        /// </summary>
        protected Task Start(CancellationToken cancellation)
        {
            return Config.Transport.HasValue ? SignalRHub.Start(Config.Transport.Value) : SignalRHub.Start();
        }

        /// <summary>
        /// Succeeds only after a successful handshake reply; every failure path stops the
        /// connection with a reason code and throws, and success starts the send queue.
        /// </summary>
        public async Task ConnectAndHandshake(IIxmebexConfigFile configFile,
            bool activationRequired, CancellationToken cancellation)
        {
            // The connect stops before opening anything if there is neither an activation request
            // nor a shared key.
            if (!activationRequired && string.IsNullOrWhiteSpace(Config.SharedKey))
                throw new ArgumentException("Missing value for SharedKey");

            // After the check above, the activation key is used exactly when activationRequired is
            // true; otherwise the handshake is signed with the shared key.
            var key = (activationRequired || string.IsNullOrWhiteSpace(Config.SharedKey)) ? HandshakeHelper.ActivationKey : Config.SharedKey;

            logger.Debug("CONNECTING ***************");
            //Connection may or may not raise HandshakeResponse immediately, so buffer reply task here
            var connectionAttemptCompletion = new TaskCompletionSource<HandshakeResponse>();

            // Lets the disconnect handler tell a connection that never opened from one that
            // dropped after the handshake was sent.
            var handshakeStarted = false;
            // ReSharper disable once InconsistentlySynchronizedField
            var handshakeStartedLock = new object();

            //*** Handshake Exchange
            EventHandler<string> onConnected = (sender, connectionId) =>
            {
                // Clearing the reason here means a disconnect after this connect only reports a
                // reason set from now on.
                DisconnectionReason = null;
                var handshake = GenerateHandshake(SignalRHub.ConnectionId, IxmebexHostInfo, Config);
                var handshakeJwt = HandshakeHelper.Encode(handshake, key);
                logger.Debug(() =>
                    "Connected, sending handshake: " + handshake.ToSerializedString(LoggingHelpers.SerializeMode.JsonString) + " " + InstanceLogDetail);
                logger.Trace(() => $"HandshakeJwt: {handshakeJwt?.Length ?? 0} chars {InstanceLogDetail}");

                // The invoke is not awaited; the reply comes back as a HandshakeResponse server
                // call, not as this call's result.
                lock (handshakeStartedLock)
                {
                    handshakeStarted = true;
                    IxmebexHub.Invoke("Handshake", activationRequired, handshakeJwt);
                }
            };
            // Records the server's version and config address, releases the waiting connect, then
            // stores keys or the server address in the config file.
            EventHandler<HandshakeResponse> onHandshakeResponse = async (sender, handshakeResponse) =>
            {
                logger.Debug(() =>
                {
                    var serialized = handshakeResponse.ToSerializedString(LoggingHelpers.SerializeMode.JsonString);
                    return "Received handshake response: " + (string.IsNullOrEmpty(handshakeResponse.SharedKey)
                        ? serialized
                        : serialized.Replace(handshakeResponse.SharedKey, "***"));
                });

                // Later read by the reconnect check in the StateChanged handler.
                ServerVersion = handshakeResponse.HubVersion;
                // A config URL from the server is resolved against the hub's base address; for 3.x
                // hubs without one, the address is built from the edge id.
                if (handshakeResponse.ConfigUrl != null)
                {
                    ServerConfigUrl = new Uri(Url?.Base, handshakeResponse.ConfigUrl);
                }
                else if (handshakeResponse.HubVersion.StartsWith("3."))
                {
                    ServerConfigUrl = Url?.Base?.AppendPfeConfigUrl(Config.EdgeId);
                }

                // Set before the config file is written, so the connect continues even if saving
                // fails; TrySet ignores a second reply or an earlier disconnect.
                connectionAttemptCompletion.TrySetResult(handshakeResponse);

                // During activation the new shared key and the server address are saved; an
                // activation reply without a key is only logged.
                if (activationRequired)
                {
                    if (string.IsNullOrWhiteSpace(handshakeResponse.SharedKey))
                    {
                        logger.Error("Activation pending, but unable to activate. Handshake: " +
                                     JsonConvert.SerializeObject(handshakeResponse));
                    }
                    else
                    {
                        try
                        {
                            await configFile
                                .Modify(c =>
                                {
                                    c.SharedKey = handshakeResponse.SharedKey;
                                    c.Server = Url.ToString();
                                })
                                .ConfigureAwait(false);
                            logger.Info($"IXMEBEX activated successfully.");
                        }
                        catch (Exception e)
                        {
                            logger.Error(
                                $"An error occurred while completing activation process. Error: {e.GetBaseException().Message}");
                        }
                    }
                }
                else if (handshakeResponse.Successful)
                {
                    // A normal successful handshake only saves the address of the server that
                    // accepted it.
                    try
                    {
                        await configFile.Modify(c => c.Server = Url.ToString());
                    }
                    catch (Exception e)
                    {
                        logger.Error(
                            $"An error occurred while saving the server address. Error: {e.GetBaseException().Message}");
                    }
                }

                // Logged after the config file work, so it may appear after ConnectAndHandshake
                // has already returned.
                logger.Info(handshakeResponse.Successful
                    ? $"Handshake to {Config.ForceServer} succeeded. Server version is {handshakeResponse.HubVersion} {InstanceLogDetail}"
                    : $"Handshake to {Config.ForceServer} failed. Error: {handshakeResponse.ErrorMessage} {InstanceLogDetail}");
            };
            // Fails the pending attempt, so a disconnect while waiting ends the wait with an
            // exception instead of waiting for the timeout.
            EventHandler<string> onDisconnected = (sender, connectionId) =>
            {
                string reason;
                lock (handshakeStartedLock)
                {
                    reason = handshakeStarted ? "Disconnected during Handshake" : "Cannot open connection";
                }

                // Read from the sender while it is disconnected, so the reason set by Disconnect
                // is visible; without one the enum's default value is passed, not ConnectionError.
                var disconnectionReason = ((IxmebexHubConnection)sender).DisconnectionReason;
                logger.Debug(reason);
                connectionAttemptCompletion.TrySetException(new HubConnectionException(reason,
                    disconnectionReason.GetValueOrDefault()));
            };
            // These subscribe only for this attempt; the finally block removes them, so later
            // reconnects do not send another handshake through them.
            OnConnected += onConnected;
            OnHandshakeResponse += onHandshakeResponse;
            OnDisconnected += onDisconnected;
            try
            {
                //Start the connection process
                await Start(cancellation).ConfigureAwait(false);
                // Cancellation is checked straight after Start and again after the wait, so a
                // cancelled attempt ends as OperationCanceledException.
                cancellation.ThrowIfCancellationRequested();


                // The connection timeout is read as milliseconds, from the config or else the
                // default config.
                var timeout = (Config.HubConnectionTimeout ?? DefaultIxmebexConfig.HubConnectionTimeout).Milliseconds();
                // Waits for whichever ends first: the handshake task, the timeout or the
                // cancellation; the result is compared with the timeout below.
                var result = await connectionAttemptCompletion.Task
                    .Or(timeout)
                    .Or(cancellation)
                    .WaitAsync();

                cancellation.ThrowIfCancellationRequested();
                // A timeout becomes a HubConnectionException, so the catch below stops the
                // connection with ConnectionError.
                if (result.Equals(timeout))
                {
                    throw new HubConnectionException("Timeout waiting for handshake response");
                }

                // The task faults only through onDisconnected, and its inner
                // HubConnectionException is rethrown so the catch below keeps its reason code.
                if (connectionAttemptCompletion.Task.IsFaulted)
                {
                    //faulted due to disconnect during handshake
                    throw connectionAttemptCompletion.Task.Exception?.InnerException
                          ?? connectionAttemptCompletion.Task.Exception
                          ?? new Exception("Task faulted");
                }

                // Server handshake acknowledgement
                var response = connectionAttemptCompletion.Task.Result;

                // A handshake rejected by the server ends as an exception carrying the server's
                // message and code.
                if (!response.Successful)
                {
                    throw new HubConnectionException(response);
                }
            }
            catch (OperationCanceledException e)
            {
                // Catches TaskCanceledException as well, since it derives from
                // OperationCanceledException; the original exception is rethrown.
                logger.Warn($"Connection to {Config.ForceServer} aborted (code 5304): {e.Message} {InstanceLogDetail}");
                Disconnect(DisconnectReasonCode.ConnectionAttemptCancelled);
                throw;
            }
            catch (HubConnectionException e)
            {
                // The connection is stopped with the code carried by the exception, which may come
                // from the server's reply or from a disconnect.
                logger.Debug($"Connection to {Config.ForceServer} failed (code 5301): {e.Message} {InstanceLogDetail}");
                Disconnect(e.DisconnectReason);
                throw;
            }
            catch (Exception e)
            {
                // Any other failure is wrapped, so callers only see OperationCanceledException or
                // HubConnectionException.
                var err = $"Connection to {Config.ForceServer} failed (code 5303): {e.Message} {InstanceLogDetail}";
                logger.Error(err);
                Disconnect(DisconnectReasonCode.ConnectionError);
                throw new HubConnectionException(err, e);
            }
            finally
            {
                // Runs on success and on every failure, so no temporary handler outlives this
                // attempt.
                OnConnected -= onConnected;
                OnHandshakeResponse -= onHandshakeResponse;
                OnDisconnected -= onDisconnected;
            }

            // Reached only after a successful handshake; until now Queue throws because no queue
            // exists.
            StartSendTask();
        }

        /// <summary>
        /// The handshake carries host information, the connection id, the engine version and the
        /// local time in round-trip ("o") format.
        /// </summary>
        protected static Handshake GenerateHandshake(string connectionId, IxmebexHostInfo hostInfo,
            IIxmebexConfig config)
        {
            return new Handshake()
            {
                HostInfo = hostInfo,
                ConnectionId = connectionId,
                Version = EdgeEngine.Version.ToString(),
                CurrentTime = DateTime.Now.ToString("o"),
                EdgeId = config.EdgeId,
                Pin = config.Pin,
                JamcStatus = HpJamcController.GetJamcInstallStatus(config),
                // Add all EdgeFeatures for now so IXMEBEX is always treated as a new client
                EdgeFeatures = EnumExtensions.Combine(EnumExtensions.GetAllValues<EdgeFeatures>())
            };
        }
        /// <summary>
        /// Waits up to 30 seconds for the stop unless a different timeout is given.
        /// </summary>
        public Task Disconnect(DisconnectReasonCode reason)
        {
            return Disconnect(reason, 30.Seconds());
        }
        public Task Disconnect(DisconnectReasonCode reason, TimeSpan timeout)
        {
            // Stored before the stop starts, so DisconnectionReason can report it once the state
            // turns Disconnected.
            DisconnectionReason = reason;
            logger.Debug($"Disconnection requested ({reason}, {timeout.TotalSeconds}s timeout) {InstanceLogDetail}");

            // The returned task completes when Stop returns; callers in this file do not await it.
            return Task.Run(() =>
            {
                try
                {
                    SignalRHub?.Stop(timeout);
                }
                catch (NullReferenceException)
                {
                    //There can be a minor race condition in SignalRHub?.Stop(timeout) calls because SignalR can queue an operation that we dispose of.
                }
            });
        }

        //// Client events

        #region Event Handlers

        private ConcurrentTaskRunner<ClientToServerMessage> SendQueue
        {
            get;
            set;
        }
        /// <summary>
        /// Final or interim outcome of one send; HubInvoke produces these, and the queue worker
        /// decides from them whether to finish, retry or park the message.
        /// </summary>
        public enum HubSendResult
        {
            Ack,
            Timeout,
            UnsupportedMethod,
            Disconnected,
            Exception
        }
        /// <summary>
        /// Checks before and after taking the lock, so the common already-paused case skips the
        /// lock, while the check inside keeps two callers from pausing twice.
        /// </summary>
        private void PauseSendQueue()
        {
            if (SendQueue == null || SendQueue.MaxConcurrent <= 0) return;
            lock (_sendQueueMaxConcurrentLock)
            {
                if (SendQueue == null || SendQueue.MaxConcurrent <= 0) return;
                logger.Warn($"Sending paused. Messages: {SendQueue.Executing} sending, {SendQueue.Queued} queued");
                // Zero concurrency keeps items queued instead of dropping them; messages already
                // sending keep running.
                SendQueue.MaxConcurrent = 0;
            }
        }
        /// <summary>
        /// Unlike pausing, this always resets the limit, even when the queue was not paused.
        /// </summary>
        private void ResumeSendQueue()
        {
            lock (_sendQueueMaxConcurrentLock)
            {
                if (SendQueue == null) return;
                logger.Info(
                    $"Sending resumed. Messages: {SendQueue.Count} total, {SendQueue.Queued} queued");
                // Restores the full limit of 10, replacing any lower limit set by error
                // throttling.
                SendQueue.MaxConcurrent = InitialMaxConcurrentClientToServerMessages;
            }
        }
        /// <summary>
        /// Creates the send queue and its worker; each queued message passes through the worker
        /// once per attempt.
        /// </summary>
        private void StartSendTask()
        {
            SendTaskCancellation = new CancellationTokenSource();
            // Each call adds another handler; a disconnect cancels the token given to the queue
            // and to every pending retry.
            OnDisconnected += (sender, s) => SendTaskCancellation?.Cancel();
            // Method names the server rejected; messages for them are dropped later without a
            // result being set.
            var invalidMethods = new List<string>();
            SendQueue =
                new ConcurrentTaskRunner<ClientToServerMessage>(InitialMaxConcurrentClientToServerMessages,
                    async (item, cancellation) =>
                    {
                        // Such a message returns without SetResult, so a caller awaiting its task
                        // keeps waiting.
                        if (invalidMethods.Contains(item.Method))
                        {
                            logger.Trace(() => $"Dropping {item}: Method unsupported by server");
                            return;
                        }
                        // Raised before the send, so after the first failure NumAttempts is 1.
                        item.IncrementAttempts();
                        var sendStart = DateTimeOffset.Now;
                        logger.Trace(
                            () =>
                                $"Sending {item}: priority {item.Priority}, queued {sendStart.Subtract(item.Queued).TotalMilliseconds}ms, queue length {SendQueue.Queued}");
                        // HubInvoke catches its exceptions, so the worker always gets a result to
                        // act on.
                        var sendResult = await HubInvoke(item);
                        logger.Trace(() =>
                        {
                            var now = DateTimeOffset.Now;
                            return
                                $"Send {item} {sendResult}: {now.Subtract(sendStart).TotalMilliseconds}ms, queued {now.Subtract(item.Queued).TotalMilliseconds}ms";
                        });
                        // Ack, UnsupportedMethod, the fourth failed send and unknown results
                        // finish the message; other failures retry it, and a disconnect parks it.
                        switch (sendResult)
                        {
                            case HubSendResult.Ack:
                                if (item.NumAttempts > 1) //only value will reflect the number of tries it took to get a ack
                                {
                                    logger.Warn($"Message {item} took {item.NumAttempts} attempts to send");
                                }
                                item.SetResult(sendResult);
                                break;
                            case HubSendResult.Timeout:
                            case HubSendResult.Exception:
                                // Throttles only while the queue is full; for example, a failure
                                // with 10 sending and a limit of 10 lowers the limit to 9, down to
                                // at least 1.
                                if (SendQueue.Executing >= SendQueue.MaxConcurrent)
                                {
                                    //Dynamically throttle the max rate up to this point (reducing flood and thrashing)
                                    lock (_sendQueueMaxConcurrentLock)
                                    {
                                        if (SendQueue.MaxConcurrent > MinimumConcurrentClientToServerMessages)
                                        {
                                            SendQueue.MaxConcurrent--;
                                            logger.Warn(
                                                $"Decreasing concurrent send limit to {SendQueue.MaxConcurrent} due to errors. Messages: {SendQueue.Executing} sending, {SendQueue.Queued} queued");
                                        }
                                    }
                                }

                                // With a maximum of 3, a message is given up when its fourth send
                                // fails.
                                if (item.NumAttempts > MaxIndividualSendAttempts)
                                {
                                    logger.Warn(
                                        $"Message {item} exceeded max attempts ({MaxIndividualSendAttempts})");
                                    item.SetResult(sendResult);
                                    return;
                                }

                                //Try again in a bit
                                _ = Task.Run(async () =>
                                {
                                    logger.Trace(() =>
                                        $"Message {item} {sendResult}, attempt {item.NumAttempts}, queued {DateTimeOffset.Now.Subtract(item.Queued).TotalMilliseconds}ms, will retry in {ResendDelay}");
                                    try
                                    {
                                        await Task.Delay(ResendDelay, cancellation);
                                    }
                                    catch (OperationCanceledException)
                                    {
                                    }
                                    // A disconnect during the delay cancels the token, so the
                                    // message finishes as Disconnected instead of being queued
                                    // again.
                                    if (!cancellation.IsCancellationRequested)
                                    {
                                        // The message goes back through the priority queue, so it
                                        // can wait behind newer messages.
                                        SendQueue?.Add(item);
                                    }
                                    else
                                    {
                                        item.SetResult(HubSendResult.Disconnected);
                                    }
                                });
                                break;
                            // The method is blocked for the rest of this queue's life, so later
                            // messages for it are dropped in the check above.
                            case HubSendResult.UnsupportedMethod:
                                logger.Warn(
                                    $"Server does not support method '{item.Method}'. Will not attempt this method anymore.");
                                invalidMethods.Add(item.Method);
                                item.SetResult(sendResult);
                                break;
                            // The message keeps its attempt count and is queued again without a
                            // result, so its caller waits until it is sent after resuming.
                            case HubSendResult.Disconnected:
                                logger.Trace($"Message {item}: Server disconnected -- error ignored");
                                // Pauses at once so the other queued messages stop trying until
                                // the Connected state resumes the queue.
                                PauseSendQueue();
                                SendQueue.Add(item);
                                break;
                            default:
                                logger.Error(
                                    $"Unhandled result type {sendResult} in {nameof(StartSendTask)}: This is an internal application problem.");
                                item.SetResult(sendResult);
                                break;
                        }
                    },
                    new PrioritizedQueue<ClientToServerMessage>(item => item.Priority),
                    SendTaskCancellation.Token);
        }

        /// <summary>
        /// Turns every outcome of one hub invoke into a HubSendResult and never throws; the order
        /// of the catch clauses decides which result wins.
        /// </summary>
        protected async Task<HubSendResult> HubInvoke(ClientToServerMessage message)
        {
            try
            {
                // Completes only when the server replies, or fails once ServerAckTimeout passes.
                await IxmebexHub.Invoke(message.Method, message.Parameters)
                    .WithTimeout(ServerAckTimeout)
                    .ConfigureAwait(false);
                return HubSendResult.Ack;
            }
            catch (TaskCanceledException e)
            {
                logger.Warn($"Send {message} failed: {e.Message}");
                // Reported as Timeout, which the queue worker retries.
                return HubSendResult.Timeout;
            }
            catch (Exception e) when (e.InnerException is InvalidOperationException invalidOperation &&
                                      invalidOperation.Message.Equals(
                                          $"'{message.Method}' method could not be resolved. " +
                                          "No method found with that name.", StringComparison.CurrentCultureIgnoreCase))
            {
                // Recognised only by the exact text of the server's message, ignoring case, in the
                // inner exception.
                return HubSendResult.UnsupportedMethod;
            }
            catch (InvalidOperationException e) when (e.Message.Equals(
                                                          "Data cannot be sent because the connection is in the disconnected state. Call start before sending any data.") ||
                                                      e.Message.Equals("Connection was disconnected before invocation result was received.") ||
                                                      e.Message.Equals("Data cannot be sent because the WebSocket connection is reconnecting."))
            {
                // These exact SignalR client messages mean the connection was down or
                // reconnecting, so the message is parked rather than counted as an error.
                return HubSendResult.Disconnected;
            }
            catch (Exception e)
            {
                logger.Warn($"Send {message} failed: {e.GetMessages()}");
                // Any other failure is retried like a timeout.
                return HubSendResult.Exception;
            }
        }

        /// <summary>
        /// Example: the 15th message of connection 2 calling LogMessage gets the id
        /// "LogMessage_2_15"; the counter is shared by all methods.
        /// </summary>
        protected string GetNextMessageId(string method) => $"{method}_{InstanceCounter}_" + Interlocked.Increment(ref _messageCounter);
        /// <summary>
        /// Throws until ConnectAndHandshake has succeeded; the returned task completes with the
        /// message's final HubSendResult.
        /// </summary>
        protected Task<HubSendResult> Queue(string method, int priority, params object[] parameters)
        {
            if (SendQueue == null)
                throw new InvalidOperationException($"Handshake not yet completed, cannot queue {method} call to server");
            var item = new ClientToServerMessage(GetNextMessageId(method), method, parameters, priority);
            SendQueue.Add(item);
            logger.Trace($"Queuing {item.MessageId}, priority {item.Priority}; queue length {SendQueue.Queued}, currently sending {SendQueue.Executing}");
            // The task stays pending while the message waits through retries or a disconnect.
            return item.TaskResult;
        }
        /// <summary>
        /// The methods below each queue one server call; the first argument names the hub method on
        /// the server, which may differ from the C# name.
        /// </summary>
        public Task<HubSendResult> LogMessage(string message)
        {
            return Queue("LogMessage", 0, message);
        }

        public Task<HubSendResult> NetworkInfo(IxmebexNetworkInfo ixmebexNetworkInfo)
        {
            return Queue("NetworkInfo", 0, ixmebexNetworkInfo);
        }

        public Task<HubSendResult> FoundDevice(Device device)
        {
            // Devices are sent in their discovered-device form, not as the engine's own device
            // objects.
            return Queue("FoundDevice", 0, device.ToDiscoveredDevice());
        }
        public Task<HubSendResult> MdsRequestedScanDeviceResult(Device device)
        {
            return Queue("MdsRequestedScanDeviceResult", 0, device.ToDiscoveredDevice());
        }

        public Task<HubSendResult> DeviceRemoved(Device device)
        {
            return Queue("DeviceRemoved", 0, device.ToDiscoveredDevice());
        }

        public Task<HubSendResult> DeviceConnectionUpdated(Device device)
        {
            // Only the server's device id and the new state are sent.
            return Queue("DeviceConnectionUpdated", 0, device.ServerDeviceId, device.DeviceState);
        }

        public Task<HubSendResult> DataValueScanned(DataValuePacket data)
        {
            return Queue("DataValueScanned", 0, data);
        }

        public Task<HubSendResult> SendLogFileList(IEnumerable<EdgeFileMetadata> logFiles)
        {
            return Queue("EdgeLogFileList", 0, logFiles);
        }

        public Task<HubSendResult> SendLogFileTransportError(EdgeLogTransportError error)
        {
            return Queue("EdgeLogFileTransportError", 0, error.FileName, error.Exception);
        }
        /// <summary>
        /// The heartbeat is the only call here queued with priority 1; every other call uses 0.
        /// </summary>
        public Task<HubSendResult> SendHeartbeat(EdgeHeartbeatPacket heartbeat)
        {
            return Queue("EdgeHeartbeat", 1, heartbeat);
        }
        public Task<HubSendResult> UpdateJamcStatus(HpJamcStatus hpJamcStatus)
        {
            return Queue("UpdateHpJamStatus", 0, hpJamcStatus);
        }

        public Task<HubSendResult> RemoteDeviceAdminStatus(Common.Models.BeamSessionStatus status)
        {
            return Queue("RemoteDeviceAdminStatus", 0, status);
        }

        public Task<HubSendResult> UpdateManagedSoftware(IEnumerable<ManagedSoftware> managedSoftware)
        {
            return Queue("InstalledManagedSoftwareUpdated", 0, managedSoftware);
        }
        public Task<HubSendResult> UninstallRequestResult(UninstallRequestResult result)
        {
            return Queue("RequestedUninstallResult", 0, result);
        }

        #endregion
    }
}

/*
 * Keeps the edge engine connected to a hub server and relays bus messages over that connection.
 * The constructor subscribes to bus messages: most are forwarded to the current Connection when
 * one exists, registry responses replace the candidate URLs, and reconnect or suspend messages
 * disconnect the connection. StartInternal launches HubConnectionTask, which calls
 * HubConnectionRunOnce in a loop until ApplicationExiting is cancelled. Each run builds candidate
 * URLs, expands them with GenerateConnectionUrl and tries them in order through
 * TryConnectingHubUrls, swapping in any new connection that succeeds. OnConnectionDisconnected
 * clears Connection again, and ReconnectionDelays supplies the wait between runs, restarting its
 * sequence when registry URLs change or a new connection succeeds.
 */
using System;
using System.Collections.Generic;
using IXMEBEX.Edge.Common;
using System.Linq;
using System.Threading.Tasks;
using System.Text.RegularExpressions;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using System.Net;
using DeepEqual.Syntax;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.PlatformSpecific;

namespace IXMEBEX.Edge.Engine
{
    public class IxmebexHubConnectionController : BaseController
    {
        /// <summary>
        /// Maps each URL to the first failure message reported for it; ReportConnectionAttemptAsync
        /// publishes only for URLs not yet present, and a successful handshake clears it so
        /// failures are reported again after a later success.
        /// </summary>
        private readonly Dictionary<string, string> _connectionAttempts = new Dictionary<string, string>();

        /// <summary>
        /// Supplies the wait between runs: Next picks a delay for a reason code, Reset restarts the
        /// sequence, and RandomMinimumInterval is used when a run sets no interval.
        /// </summary>
        protected IReconnectIntervals ReconnectionDelays;

        private readonly IIxmebexHubConnectionFactory ixmebexHubConnectionFactory;
        private readonly ISignalRHubConnectionFactory signalRHubConnectionFactory;

        public IxmebexHubConnectionController(ApplicationExitingToken token,
            IIxmebexConfig currentConfig,
            IIxmebexConfigFile configFile,
            IxmebexHostInfo ixmebexHostInfo,
            MessageBus bus,
            IWebProxy proxy,
            GlobalStatus globalStatus,
            IIxmebexHubConnectionFactory ixmebexHubConnectionFactory,
            ISignalRHubConnectionFactory signalRHubConnectionFactory,
            IReconnectIntervalsFactory reconnectIntervalsFactory) : base(token, bus)
        {
            #region Dependency Injection Assignments
            CurrentConfig = currentConfig;
            IxmebexHostInfo = ixmebexHostInfo;
            ConfigFile = configFile;
            Proxy = proxy;
            GlobalStatus = globalStatus;
            this.ixmebexHubConnectionFactory = ixmebexHubConnectionFactory;
            this.signalRHubConnectionFactory = signalRHubConnectionFactory;
            #endregion

            // Connection is still null here, so the initial status reports no connection and no
            // message.
            GlobalStatus.UpdateConnectionStatus(Connection, null);
            GlobalStatus.UpdateActivationStatus(CurrentConfig, null);

            ReconnectionDelays = reconnectIntervalsFactory.Create();

            // Handlers below use null-conditional calls, so messages that arrive while no
            // connection exists are dropped rather than queued; network info is at least kept in a
            // property.
            Bus.Subscribe<IxmebexNetworkInfo>(newNetworkInfo =>
            {
                IxmebexNetworkInfo = newNetworkInfo;
                Connection?.NetworkInfo(newNetworkInfo);
            });
            Bus.Subscribe<IEnumerable<ManagedSoftware>>(managedSoftware =>
            {
                Connection?.UpdateManagedSoftware(managedSoftware);
            });
            Bus.Subscribe<UninstallRequestResult>(uninstallResult =>
            {
                Connection?.UninstallRequestResult(uninstallResult);
            });

            // We've received data about a registry and if we use that, we should reset the connection delays
            bus.Subscribe<IxmebexRegistryResponse>(response =>
            {
                // A null response is ignored, so the current activation and hub URLs stay in
                // place.
                if (response == null)
                {
                    Logger.Error("Received empty activation response from server.");
                    return;
                }

                #region Log the reset of the delays when we're about to use new URLs
                // Contents are compared rather than references, so a registry that resends the
                // same list keeps the current back-off; only one branch runs, but either one
                // resets the delays.
                if ((response.ActivateUrls?.Any() ?? false) && !ActivationUrls.IsDeepEqual(response.ActivateUrls))
                {
                    Logger.Info("New activation URLs: " + response.ActivateUrls.Join("; "));
                    ReconnectionDelays.Reset();
                }
                else if ((response.HubUrls?.Any() ?? false) && !HubUrls.IsDeepEqual(response.HubUrls))
                {
                    Logger.Info("New server URLs: " + response.HubUrls.Join("; "));
                    ReconnectionDelays.Reset();
                }
                #endregion

                // Both lists are replaced even when the response omits them, so a response without
                // HubUrls sets HubUrls to null. LastWorkingUrl is taken from the config's Server
                // value, not from the response.
                ActivationUrls = response.ActivateUrls?.ToList();
                HubUrls = response.HubUrls?.ToList();
                LastWorkingUrl = CurrentConfig?.Server;
            });

            bus.Subscribe<ReconnectToServerRequest>(request =>
            {
                if (Connection == null)
                {
                    Logger.Info($"{request.LogMessage}, but no active connection");
                    return;
                }
                // A connection that is already down is left alone; the connection loop handles
                // reconnecting it.
                if (Connection.IsDisconnected)
                {
                    Logger.Info($"{request.LogMessage}, but server connection is {Connection?.ConnectionState}");
                    return;
                }
                Logger.Warn($"{request.LogMessage}, reconnecting to server...");
                // Dropping a live connection lets a later HubConnectionRunOnce pass see it as
                // disconnected and try the URLs again.
                Connection.Disconnect(request.ReasonCode);
            });

            Bus.Subscribe<DataValuePacket>(async data =>
            {
                Logger.Trace(() => $"Data scanned: {data}");
                // Checked explicitly because awaiting a null-conditional call on a null Connection
                // would await a null task and throw.
                if (Connection == null)
                    return;
                await Connection.DataValueScanned(data);
            });
            Bus.Subscribe<Device>(device => Connection?.FoundDevice(device));
            Bus.Subscribe<DeviceRemoved>(removed => Connection?.DeviceRemoved(removed.Device));
            Bus.Subscribe<MdsRequestedScanDeviceResult>(result => Connection?.MdsRequestedScanDeviceResult(result.Device));
            Bus.Subscribe<DeviceConnectionUpdated>(
                updatedDevice => Connection?.DeviceConnectionUpdated(updatedDevice.Device));

            bus.Subscribe<PlatformPowerStateChanged>(powerState =>
            {
                // Only suspend is handled; other power modes are ignored and reconnection after
                // resume is left to the connection loop.
                if (powerState.Mode == PlatformPowerStates.Suspend)
                {
                    Logger.Warn("OS going into suspend, disconnecting");
                    Connection?.Disconnect(DisconnectReasonCode.PlatformSuspend);
                }
            });

            Bus.Subscribe<IEnumerable<EdgeFileMetadata>>(logFiles => Connection?.SendLogFileList(logFiles));
            Bus.Subscribe<EdgeLogTransportError>(error => Connection?.SendLogFileTransportError(error));

            Bus.Subscribe<EdgeHeartbeatPacketWrapper>(async heartbeat =>
            {
                // Without a connection the callback is not invoked at all, so the sender gets no
                // send result.
                if (Connection == null)
                    return;
                var sendResult = await Connection.SendHeartbeat(heartbeat.Packet);
                heartbeat.Callback?.Invoke(sendResult);
            });

            Bus.Subscribe<HpJamcStatus>(status => Connection?.UpdateJamcStatus(status));

            Bus.Subscribe<BeamSessionStatus>(status => Connection?.RemoteDeviceAdminStatus(status));
        }

        public override string LoggerName => "HubConnection";

        #region Dependency Injection Properties
        protected IIxmebexConfig CurrentConfig { get; }
        public IIxmebexConfigFile ConfigFile { get; }
        public IxmebexHostInfo IxmebexHostInfo { get; }
        public IWebProxy Proxy { get; set; }
        public GlobalStatus GlobalStatus { get; set; }
        public IxmebexNetworkInfo IxmebexNetworkInfo { get; set; }
        #endregion

        /// <summary>
        /// Set only by HubConnectionRunOnce after a successful switch, and cleared by
        /// OnConnectionDisconnected and by the finally block of HubConnectionTask.
        /// </summary>
        public IIxmebexHubConnection Connection { get; private set; }

        protected IReadOnlyList<string> HubUrls { get; set; }
        protected IReadOnlyList<string> ActivationUrls { get; set; }
        protected string LastWorkingUrl { get; set; }

        #region HubConnection/RetryTask
        /// <summary>
        /// Runs one connection pass and returns how long the loop should wait. Failures are logged
        /// and published as IxmebexHubConnectionFailure, and the pass still returns a delay. A
        /// cancellation raised inside the try is caught like any other failure and then raised
        /// again by the check after the try.
        /// </summary>
        internal async Task<TimeSpan> HubConnectionRunOnce()
        {
            TimeSpan? reconnectInterval = null;
            try
            {
                Logger.Trace(() => InformationStatus());

                // With a Pin that parses as a GUID, activation means no SharedKey has been stored
                // yet; otherwise activation means the registry supplied activation URLs. For
                // example, a GUID Pin with an empty SharedKey gives true, and a non-GUID Pin with
                // two activation URLs also gives true.
                var activation = !CurrentConfig.Pin.IsNullOrWhiteSpace() && Guid.TryParse(CurrentConfig.Pin, out _)
                    ? CurrentConfig.SharedKey.IsNullOrWhiteSpace()
                    : ActivationUrls?.Any() == true;

                IEnumerable<IxmebexHubUrl> ixmebexHubUrls = null;
                // Only one source is used, in this order of precedence: the forced server, then
                // registry activation URLs, then registry hub URLs.
                if (!CurrentConfig.ForceServer.IsNullOrWhiteSpace())
                {
                    ixmebexHubUrls = new[]
                    {
                        new IxmebexHubUrl {Source = IxmebexHubUrlSource.ForceServerConfigUrl, Url = CurrentConfig.ForceServer}
                    };
                }
                else if (ActivationUrls?.Any() == true)
                {
                    ixmebexHubUrls = ActivationUrls.Select(activationUrl => new IxmebexHubUrl
                    {
                        Source = IxmebexHubUrlSource.RegistryActivationUrl,
                        Url = activationUrl
                    });
                }
                else if (HubUrls?.Any() == true)
                {
                    ixmebexHubUrls = HubUrls.Select(hubUrl => new IxmebexHubUrl
                    {
                        Source = IxmebexHubUrlSource.RegistryHubUrl,
                        Url = hubUrl
                    });
                }

                // The last working URL is appended after the other candidates as a fallback, but
                // only when there is no live connection or the live one is on a different URL.
                if (LastWorkingUrl != null)
                {
                    var currentHubUrl = CurrentConnectionUrl?.Hub?.ToString() ?? CurrentConnectionUrl?.Base?.ToString();
                    if (Connection == null || Connection.IsDisconnected)
                    {
                        ixmebexHubUrls = ixmebexHubUrls == null ?
                            new[]
                            {
                                new IxmebexHubUrl {Source = IxmebexHubUrlSource.LastKnownUrl, Url = LastWorkingUrl}
                            } :
                        ixmebexHubUrls.Concat(new[]
                        {
                            new IxmebexHubUrl {Source = IxmebexHubUrlSource.LastKnownUrl, Url = LastWorkingUrl}
                        });
                    }
                    else if (Connection != null && !UriHelper.AreEqual(currentHubUrl, LastWorkingUrl))
                    {
                        ixmebexHubUrls = ixmebexHubUrls == null ?
                            new[]
                            {
                                new IxmebexHubUrl {Source = IxmebexHubUrlSource.LastKnownUrl, Url = LastWorkingUrl}
                            } :
                        ixmebexHubUrls.Concat(new[]
                        {
                            new IxmebexHubUrl {Source = IxmebexHubUrlSource.LastKnownUrl, Url = LastWorkingUrl}
                        });
                    }
                }

                // Each candidate expands to one or more concrete URLs that keep its Source. A null
                // list from no source and no LastWorkingUrl gives null, so no attempt is made and
                // the pass returns RandomMinimumInterval.
                var allIxmebexHubUrls = ixmebexHubUrls?.SelectMany(ixmebexHubUrl => GenerateConnectionUrls(ixmebexHubUrl)).ToArray();

                if (allIxmebexHubUrls?.Any() == true)
                {
                    var currentHubUrl = CurrentConnectionUrl?.Hub?.ToString() ?? CurrentConnectionUrl?.Base?.ToString();

                    // An open connection to one of the received URLs is not changed
                    if (Connection == null || Connection.IsDisconnected || currentHubUrl == null ||
                        allIxmebexHubUrls.All(x => !currentHubUrl.StartsWith(x.Url)))
                    {
                        var connectionAttemptResult = await TryConnectingHubUrls(allIxmebexHubUrls, activation).ConfigureAwait(false);

                        ApplicationExiting.ThrowIfCancellationRequested();

                        if (connectionAttemptResult.Successful)
                        {
                            // A result on the same hub as the current connection counts as not
                            // switching. TryConnectingHubUrls returns one when every candidate
                            // failed but the current connection is on LastWorkingUrl, so the
                            // back-off advances with RegistryUrlsFailed instead.
                            if (UriHelper.AreEqual(connectionAttemptResult.Connection.Url.Hub, Connection?.Url?.Hub))
                            {
                                Logger.Debug("RegistryUrlsFailed, getting the next reconnect interval");
                                reconnectInterval = ReconnectionDelays.Next(DisconnectReasonCode.RegistryUrlsFailed);
                            }
                            else
                            {
                                Logger.Debug(() => $"Successful connection: {connectionAttemptResult.Connection}");

                                ReconnectionDelays.Reset();

                                // The old connection is disconnected with SwitchedHub and then
                                // disposed; failures in either step are only logged so the switch
                                // still completes.
                                IIxmebexHubConnection disconnectingIxmebexHubConnection = null;

                                if (Connection != null)
                                {
                                    // Save a reference to the previous connection
                                    disconnectingIxmebexHubConnection = Connection;

                                    Logger.Warn($"Replacing current connection: {disconnectingIxmebexHubConnection}");

                                    try
                                    {
                                        await disconnectingIxmebexHubConnection.Disconnect(DisconnectReasonCode.SwitchedHub).ConfigureAwait(false);
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.Warn($"Disconnection from {disconnectingIxmebexHubConnection} failed: {ex.GetMessages()}");
                                    }
                                    finally
                                    {
                                        try
                                        {
                                            disconnectingIxmebexHubConnection?.Dispose();
                                        }
                                        catch (Exception ex)
                                        {
                                            Logger.Warn($"Disposing {disconnectingIxmebexHubConnection} failed: {ex.GetMessages()}");
                                        }
                                    }
                                }

                                // To release reference count
                                disconnectingIxmebexHubConnection = null;

                                // Setup a disconnect event before assigning the connection
                                connectionAttemptResult.Connection.OnDisconnected += OnConnectionDisconnected;

                                // OnConnectionDisconnected ignores senders other than the current
                                // Connection, so a late disconnect from the replaced connection
                                // cannot clear this one.
                                Connection = connectionAttemptResult.Connection;

                                // Publishing the connection on the bus tells other subscribers
                                // that a new hub connection is active.
                                await Bus.Publish(Connection);

                                GlobalStatus.UpdateConnectionStatus(Connection, null);
                                GlobalStatus.UpdateActivationStatus(CurrentConfig, null);
                            }
                        }
                        else
                        {
                            // On failure the result chooses the delay from ReconnectionDelays,
                            // based on its own reason.
                            reconnectInterval = connectionAttemptResult.GetReconnectInterval(ReconnectionDelays);
                        }

                        if (connectionAttemptResult.Connection == null)
                        {
                            Logger.Debug("Connection is NULL");
                        }
                        else if (connectionAttemptResult.DisconnectReason != null)
                        {
                            Logger.Debug("Server has signaled for disconnect with code: " + $"{connectionAttemptResult.DisconnectReason}");
                            // An IXMEBEXActivated disconnect code is passed to the activation
                            // status, whether or not the attempt succeeded.
                            if (connectionAttemptResult.DisconnectReason == DisconnectReasonCode.IXMEBEXActivated)
                            {
                                GlobalStatus.UpdateActivationStatus(CurrentConfig, DisconnectReasonCode.IXMEBEXActivated);
                            }
                        }

                        // Release any references to current connection
                        connectionAttemptResult = null;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Failure in connection: " + ex.Message);
                Logger.Debug($"Failure in connection: {ex}");

                await Bus.Publish(new IxmebexHubConnectionFailure { HubUrls = HubUrls, Exception = ex}).ConfigureAwait(false);
            }

            ApplicationExiting.ThrowIfCancellationRequested();

            if (reconnectInterval.HasValue)
            {
                // The retry time is shown in UTC, as now plus the interval.
                GlobalStatus.UpdateConnectionStatus(Connection, $"Retrying at {DateTime.UtcNow.Add(reconnectInterval.Value)}");
                Logger.Warn($"Retrying connection in {reconnectInterval.Value}");
            }

            // The connection task waits this long before the next attempt
            return reconnectInterval ?? ReconnectionDelays.RandomMinimumInterval;
        }

        /// <summary>
        /// Repeats connection passes, awaiting each returned delay combined with
        /// ApplicationExiting. Any exception ends the loop, disconnects with EdgeStopping and
        /// reports "Shutting down". If the loop ends without an exception, the catch block does not
        /// run and Connection is only set to null.
        /// </summary>
        internal async Task HubConnectionTask()
        {
            try
            {
                while (!ApplicationExiting.IsCancellationRequested)
                {
                    var delay = await HubConnectionRunOnce();
                    await delay.Or(ApplicationExiting).WaitAsync().ConfigureAwait(false);
                }
            }
            catch (Exception)
            {
                // Disconnect the agent
                Connection?.Disconnect(DisconnectReasonCode.EdgeStopping);
                GlobalStatus.UpdateConnectionStatus(null, "Shutting down");
            }
            finally
            {
                Connection = null;
            }
        }
        #endregion

        /// <summary>
        /// Starts the loop through RunTask and returns at once without waiting for it.
        /// </summary>
        protected override Task StartInternal()
        {
            RunTask("HubConnection", HubConnectionTask);
            return Task.FromResult(true);
        }

        /// <summary>
        /// Null when there is no connection.
        /// </summary>
        public IxmebexHubServerUri CurrentConnectionUrl => Connection?.Url;

        /// <summary>
        /// Tries each distinct URL once, in order of first appearance, because GroupBy keeps
        /// first-key order and merges the same URL coming from several sources. It returns the
        /// first successful handshake, or stops early on MaximumEdgeSeat. If everything fails, it
        /// returns the existing connection when that is on LastWorkingUrl, and otherwise the last
        /// failure result, which is null for an empty list.
        /// </summary>
        protected async Task<IxmebexHubConnectionAttemptResult> TryConnectingHubUrls(IReadOnlyList<IxmebexHubUrl> ixmebexHubUrls, bool activation)
        {
            IxmebexHubConnectionAttemptResult connectionAttemptResult = null;
            var grouped = ixmebexHubUrls.GroupBy(x => x.Url);
            foreach (var urlGroup in grouped)
            {
                var url = urlGroup;
                var sources = string.Join(", ", ixmebexHubUrls.Select(x => x.Source));

                // Cancellation is checked before each URL, and the pass returns a failure result
                // that carries the message instead of throwing.
                if (ApplicationExiting.IsCancellationRequested)
                {
                    Logger.Info("Cancellation requested while trying to connect to hub. Canceling connection attempt.");
                    return new IxmebexHubConnectionAttemptResult("Cancellation requested while trying to connect to hub. Canceling connection attempt.");
                }

                IIxmebexHubConnection tempIxmebexHubConnection = null;
                try
                {
                    #region Get effective config
                    // Builds a config that combines a ForceServer of this URL with CurrentConfig
                    // for the new connection.
                    var effectiveConfig = new EffectiveIxmebexConfig(new IIxmebexConfig[]
                    {
                        new IxmebexConfig
                        {
                            ForceServer = url.Key,
                        },
                        CurrentConfig
                    });
                    #endregion

                    // URLs that are neither https nor a single-label host are skipped unless
                    // CurrentConfig allows them. For example, http on a host without dots passes,
                    // while http on a dotted host such as a.b is skipped. If every URL is skipped,
                    // the result carries this message.
                    if (!CurrentConfig.AllowUnsecureHubConnections.GetValueOrDefault() && IsUnsecureConnection(url.Key))
                    {
                        Logger.Warn("Non-secure connection will not be attempted to Hub for: [" +
                     $"{sources}" + "]" +
                     $"{url.Key}" + ". Connections must be made over SSL.");

                        await ReportConnectionAttemptAsync(url.Key,
                            "Non secure connection not attempted.",
                            ixmebexHubUrls.Select(x => x.Url)).ConfigureAwait(false);

                        connectionAttemptResult = new IxmebexHubConnectionAttemptResult(
                            "Non-secure connection will not be attempted to Hub for: [" +
                     $"{sources}" + "]" +
                     $"{url.Key}" + ". Connections must be made over SSL.");
                        continue;
                    }

                    var status = $"Attempting to {(activation ? "activate" : "connect")} to [{sources}]{url.Key}..";
                    Logger.Info(status);
                    // The status is published before the attempt so GlobalStatus shows which URL
                    // is being tried.
                    GlobalStatus.UpdateConnectionStatus(this.Connection, status);

                    // Give it a different reference to avoid potential race conditions willfully ignoring disconnects
                    tempIxmebexHubConnection = ixmebexHubConnectionFactory.Create(effectiveConfig, IxmebexHostInfo, Proxy, Bus, signalRHubConnectionFactory);

                    await tempIxmebexHubConnection.ConnectAndHandshake(ConfigFile, activation, ApplicationExiting).ConfigureAwait(false);

                    // Clearing the reported failures lets the same URLs publish a failure again
                    // after this success.
                    _connectionAttempts.Clear();

                    // The new connection is returned without the OnDisconnected handler; the
                    // caller attaches it before assigning Connection.
                    return new IxmebexHubConnectionAttemptResult(tempIxmebexHubConnection);
                }
                catch (Exception ex)
                {
                    #region Log
                    var exceptionStatus = $"Failed connecting to hub [{sources}]{url.Key}: {ex.GetMessages()}";
                    Logger.Warn(exceptionStatus);
                    Logger.Trace(() => $"{exceptionStatus}:\n{ex}");
                    #endregion

                    #region Try disposing the temporary connection
                    try
                    {
                        // A connection that failed its handshake is disposed here so it is not
                        // left open; only the successful one is handed back.
                        tempIxmebexHubConnection?.Dispose();
                    }
                    catch
                    {
                        // It already failed connecting, so failing to dispose it as well should be OK to ignore
                    }
                    #endregion

                    // Published at most once per URL until a successful handshake clears the
                    // record.
                    await ReportConnectionAttemptAsync(url.Key, ex.GetMessages(), ixmebexHubUrls.Select(x => x.Url)).ConfigureAwait(false);

                    // Report the exception to global status
                    connectionAttemptResult = new IxmebexHubConnectionAttemptResult(ex);

                    #region Update Activation and Connection Statuses
                    // A failure that carries a server disconnect code updates the activation
                    // status; a plain failure updates the connection status with the error text.
                    if (connectionAttemptResult.DisconnectReason != null)
                    {
                        // Server has sent back a specific disconnect code
                        GlobalStatus.UpdateActivationStatus(CurrentConfig, connectionAttemptResult.DisconnectReason);
                    }
                    else
                    {
                        // Just a connection failure, update connection status
                        GlobalStatus.UpdateConnectionStatus(Connection, exceptionStatus);
                    }

                    // A MaximumEdgeSeat refusal stops the remaining URLs from being tried. Other
                    // failures move on to the next URL, keeping only the latest result.
                    if (connectionAttemptResult.DisconnectReason == DisconnectReasonCode.MaximumEdgeSeat)
                    {
                        return connectionAttemptResult;
                    }
                    #endregion
                }
            }

            // Every URL failed, but a live connection on the last working URL is kept and returned
            // as the result.
            if (Connection != null && UriHelper.AreEqual(CurrentConnectionUrl.Hub, LastWorkingUrl))
            {
                #region Check if Connection is open and on the last successful connection URL
                // We are connected and haven't managed to find another connection
                Logger.Info("Failed to connect to any of the received hub URLs but still connected to the last known url " +
                 $"{LastWorkingUrl}" + ": " +
                 $"{ixmebexHubUrls.Select(x => $"[{x.Source}]{x.Url}").Join(", ")}");
                #endregion

                return connectionAttemptResult = new IxmebexHubConnectionAttemptResult(Connection);
            }

            Logger.Error("Failed to connect to any of the received hub URLs: " +
             $"{ixmebexHubUrls.Select(x => $"[{x.Source}]{x.Url}").Join(", ")}");

            return connectionAttemptResult;
        }

        /// <summary>
        /// The published exception message is the failure text followed by "=&gt;" and the URL's
        /// host after ShrinkString(16).
        /// </summary>
        private Task ReportConnectionAttemptAsync(string url, string msg, IEnumerable<string> hubUrls)
        {
            // Verify that this exception only is posted once 
            if (!_connectionAttempts.ContainsKey(url))
            {
                _connectionAttempts.Add(url, msg);
                return Bus.Publish(new IxmebexHubConnectionFailure
                {
                    HubUrls = hubUrls,
                    Exception = new Exception(msg + "=>" + ParseHostname(url).ShrinkString(16))
                });
            }
            return Task.FromResult(true);
        }

        /// <summary>
        /// Throws for null or blank input; new Uri also throws for strings without a scheme. URLs
        /// from GenerateConnectionUrl get a scheme added when none is present.
        /// </summary>
        private string ParseHostname(string uri)
        {
            if (uri == null)
            {
                throw new ArgumentNullException(nameof(uri));
            }
            else if (string.IsNullOrWhiteSpace(uri))
            {
                throw new Exception("parameter uri is empty.");
            }

            var u = new Uri(uri);

            return u.Host;
        }

        /// <summary>
        /// The URL is lowercased first, so an upper-case HTTPS prefix still counts as secure; a
        /// single-label hostname form also counts as secure.
        /// </summary>
        private static bool IsUnsecureConnection(string url)
        {
            url = url.ToLowerInvariant();
            var httpsUrl = url.StartsWith("https://");
            var secure = httpsUrl || IsHostnameUrl(url);
            return !secure;
        }

        public static IEnumerable<string> GenerateConnectionUrl(string url, bool allowUnsecureUrls)
        {
            url = Regex.Replace(url, "^(.+?)(/dcahub){0,1}/*$", "$1/dcahub", RegexOptions.IgnoreCase).ToLowerInvariant();
            if (!Regex.IsMatch(url, "^[a-z]+://", RegexOptions.IgnoreCase))
            {
                yield return "https://" + url;
                if (allowUnsecureUrls || IsHostnameUrl(url))
                    yield return "http://" + url;
                yield break;
            }
            yield return url;
        }

        /// <summary>
        /// Matches an optional http or https prefix, a host of letters, digits and hyphens only,
        /// optional ports and an optional path. A dot in the host makes it fail, so "a.b/dcahub"
        /// does not match.
        /// </summary>
        private static bool IsHostnameUrl(string url)
        {
            return Regex.IsMatch(url,
                @"^(http://|https://){0,1}[a-z0-9\-]+(:\d+)*(/.*)*$", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Combines a ForceServer of the given URL with CurrentConfig, in the same way as the
        /// config built in TryConnectingHubUrls.
        /// </summary>
        protected IIxmebexConfig GetHubConfiguration(string serverUrl)
        {
            var effectiveConfig = new EffectiveIxmebexConfig(new IIxmebexConfig[]
            {
                new IxmebexConfig
                {
                    ForceServer = serverUrl,
                },
                this.CurrentConfig
            });
            return effectiveConfig;
        }

        private string InformationStatus() => $"Connection: {Connection?.InstanceCounter}, State: {Connection?.ConnectionState}, Id: {Connection?.ConnectionId}, Url: {Connection?.Url}";

        /// <summary>
        /// Whether http variants are generated depends on the ConfigFile setting, while
        /// TryConnectingHubUrls filters them using the CurrentConfig setting.
        /// </summary>
        private IEnumerable<IxmebexHubUrl> GenerateConnectionUrls(IxmebexHubUrl ixmebexHubUrl)
        {
            return GenerateConnectionUrl(ixmebexHubUrl.Url, ConfigFile.AllowUnsecureHubConnections.GetValueOrDefault())
                .Select(generatedUrl => new IxmebexHubUrl { Source = ixmebexHubUrl.Source, Url = generatedUrl });
        }

        /// <summary>
        /// Acts only when the sender is an IxmebexHubConnection that is still the current
        /// Connection. It then clears Connection, updates the status and publishes
        /// IxmebexHubDisconnected without awaiting it, so the next pass finds no connection and
        /// tries the URLs again.
        /// </summary>
        private void OnConnectionDisconnected(object sender, string connectionId)
        {
            var ixmebexHubConnection = sender as IxmebexHubConnection;
            if (ixmebexHubConnection == null)
                return;
            // Don't clear if it's already a different connection
            if (ixmebexHubConnection != Connection)
                return;
            Connection = null;
            GlobalStatus.UpdateConnectionStatus(Connection, null);
            Bus.Publish(new IxmebexHubDisconnected());
        }
    }
}

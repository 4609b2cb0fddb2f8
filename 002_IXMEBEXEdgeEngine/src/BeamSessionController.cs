/*
 * Runs relay sessions that expose either a discovered network device or the local web UI through a
 * remote server. The constructor subscribes to two request types on the message bus and starts
 * each one as a named background task running BeamSession. BeamSession validates the request and
 * checks device targets against the discovered-device repository through ResolveIpAsync. It then
 * opens a BeamClient and publishes a single status object on the bus each time its state changes.
 * ActiveSessions holds that status object for as long as the session runs, and the certificate
 * callback registered in the constructor and removed in Dispose reads it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using Microsoft.AspNet.SignalR.Client;
using RemoteDeviceAdmin.Client;
using RemoteDeviceAdmin.Common;
using ServerCertificateValidationHelper = IXMEBEX.Edge.Engine.Helpers.ServerCertificateValidationHelper;

namespace IXMEBEX.Edge.Engine
{
    public class BeamSessionController : BaseController
    {
        /// <summary>
        /// Entries are added before any validation and removed in BeamSession's finally block, so
        /// rejected and failing attempts are also listed while they run.
        /// </summary>
        public List<BeamSessionStatus> ActiveSessions { get; } = new List<BeamSessionStatus>();

        public BeamSessionController(ApplicationExitingToken applicationExiting, MessageBus bus, IIxmebexConfig ixmebexConfig, GlobalStatus globalStatus, DeviceRepository devices, LocalDnsClient localDnsClient) : base(applicationExiting, bus)
        {
            IxmebexConfig = ixmebexConfig;
            GlobalStatus = globalStatus;
            Devices = devices;
            DnsClient = localDnsClient;
            // Device requests pass only the host argument, so localWebUiPort stays null; the task
            // name is the request id with a type prefix.
            bus.Subscribe<RemoteDeviceAdminSession>(request => RunTask("RemoteDeviceLink-" + request.RequestId, BeamSession(request, request.IpOrHost)));
            // Web UI requests pass only the port and turn off per-request logging; a null
            // GlobalStatus or missing port gives a null port, which BeamSession rejects as a
            // disabled web UI.
            bus.Subscribe<RemoteWebUiSession>(request => RunTask("RemoteWebUi-" + request.RequestId, BeamSession(request, localWebUiPort: GlobalStatus?.WebUiPort, logAllRequests: false)));

            ServerCertificateValidationHelper.Instance.AddCallback(CertificateValidationCallback);
        }

        public override string LoggerName => "RemoteDeviceLink";

        protected IIxmebexConfig IxmebexConfig { get; }

        protected GlobalStatus GlobalStatus { get; }

        protected DeviceRepository Devices { get; }

        protected LocalDnsClient DnsClient { get; }

        public void Dispose()
        {
            ServerCertificateValidationHelper.Instance.RemoveCallback(CertificateValidationCallback);
        }

        /// <summary>
        /// Exactly one of deviceIpOrHostUri and localWebUiPort must be set. The same statusMessage
        /// instance is changed and republished at each step, and the initial Connecting state is
        /// never published, so it is visible only through ActiveSessions. Exceptions are caught and
        /// turned into an ErrorGeneral status rather than rethrown.
        /// </summary>
        protected async Task BeamSession(BeamSession request, string deviceIpOrHostUri = null, int? localWebUiPort = null, bool logAllRequests = true)
        {
            // Status message object published to MessageBus
            var statusMessage = new BeamSessionStatus() { RequestId = request.RequestId, State = BeamConnectionState.Connecting };
            // Stays null until the target is resolved, so failures before that point log with an
            // empty prefix.
            string logPrefix = null;
            ActiveSessions.Add(statusMessage);
            try
            {
                try
                {
                    // Validate request
                    var deviceTarget = !string.IsNullOrWhiteSpace(deviceIpOrHostUri);
                    if (deviceTarget && localWebUiPort.HasValue)
                    {
                        statusMessage.State = BeamConnectionState.ErrorGeneral;
                        statusMessage.ErrorMessage = "Invalid session request";
                        Logger.Error("Invalid session request: Only one of deviceIpOrHostUri or localWebUiPort must be provided.");
                        await Bus.Publish(statusMessage).ConfigureAwait(false);
                        return;
                    }

                    // A port of 0 is treated the same as no port, so a web UI request with port 0
                    // stops here instead of reaching LocalhostUri, which would throw for 0.
                    if (!deviceTarget && (localWebUiPort ?? 0) == 0)
                    {
                        statusMessage.State = BeamConnectionState.ErrorLocalUnavailable;
                        statusMessage.ErrorMessage = "Local WebUI is disabled";
                        Logger.Error("Invalid session request: Local WebUI is disabled.");
                        await Bus.Publish(statusMessage).ConfigureAwait(false);
                        return;
                    }

                    // Resolve target URI
                    var targetUri = deviceTarget ? deviceIpOrHostUri.ParseAsHttpUri() : LocalhostUri(localWebUiPort.Value);
                    statusMessage.Target = targetUri;
                    logPrefix = deviceTarget
                        ? $"[{targetUri} {request.RequestId.Truncate(6)}]"
                        : "[WebUI " + request.RequestId.Truncate(6) + "]";

                    // Validate target IP
                    if (deviceTarget)
                    {
                        // Host names are resolved so that a device addressed by name can be
                        // matched against the IPs of discovered devices; a failed lookup can yield
                        // null, which is passed on to ContainsIP.
                        var targetIp = await ResolveIpAsync(targetUri).ConfigureAwait(false);
                        if (!Devices.ContainsIP(targetIp))
                        {
                            statusMessage.State = BeamConnectionState.PermissionDenied;
                            statusMessage.ErrorMessage = $"Target {targetUri} (IP {targetIp}) is not in the list of discovered devices";
                            Logger.Info($"{logPrefix} Remote Device Link session {request.RequestId} denied: {statusMessage.ErrorMessage}");
                            await Bus.Publish(statusMessage).ConfigureAwait(false);
                            return;
                        }
                    }

                    // Configure
                    var inactivityTimeout = TimeSpan.FromSeconds(request.InactivityTimeout);
                    var sessionLimit = TimeSpan.FromSeconds(request.SessionLimit);
                    // The SignalR trace writer is attached only when trace logging is enabled;
                    // otherwise the option is null.
                    var options = new BeamClientOptions
                    {
                        Server = request.RDAServer.ParseAsHttpUri(),
                        SignalrTraceWriter = Logger.IsTraceEnabled ? new NLogTextWriter(Logger, NLog.LogLevel.Trace) : null
                    };

                    // Connect
                    Logger.Info($"{logPrefix} Remote Device Link session {request.RequestId} starting: Connecting to {options.Server} and {targetUri}...");
                    // The using block disposes the client when WaitAsync returns or when an
                    // exception leaves the block, so in the error path the client is already
                    // disposed when the error status is published.
                    using (var beamClient = await BeamClient.Create(IxmebexConfig.EdgeId, targetUri, options).ConfigureAwait(false))
                    {
                        beamClient.OnError += e => { Logger.Warn($"{logPrefix} {e.GetMessages()}"); Logger.Debug($"{logPrefix} {e}"); };
                        beamClient.OnLoadUrlError += (a, httpRequest, httpResponse, ex) =>
                        {
                            Logger.Warn($"{logPrefix} Error {httpRequest?.Method} {httpRequest?.RequestUri}: {ex.GetMessages()}. {(int?)httpResponse?.StatusCode} {httpResponse?.StatusDescription}, Content-Length: {httpResponse?.ContentLength}, Content-Type: {httpResponse?.ContentType}");
                        };
                        // Diagnostic handlers are attached only when the matching log level is
                        // enabled, and request-level logging is attached only for sessions with
                        // logAllRequests set.
                        if (Logger.IsDebugEnabled) beamClient.OnConnectionStateChange += s => Logger.Debug($"{logPrefix} Connection {s.OldState}->{s.NewState}");
                        if (logAllRequests == true && Logger.IsDebugEnabled)
                        {
                            beamClient.OnLoadUrlRequestStarting += (a, httpRequest) =>
                            {
                                var logMessage = $"{logPrefix} {httpRequest?.Method} {httpRequest?.RequestUri}";
                                if (httpRequest?.ContentLength > 0) Logger.Debug($"{logMessage}: {httpRequest.ContentLength} bytes, Content-Type: {httpRequest.ContentType} ...");
                                else Logger.Debug(logMessage + " ...");
                            };
                            if (Logger.IsTraceEnabled)
                            {
                                beamClient.OnPacketSending += (a, httpRequest, _, bytes, complete) =>
                                    Logger.Trace($"{logPrefix} {httpRequest?.Method} {httpRequest?.RequestUri}: relaying {bytes} bytes ({(complete ? "complete" : "incomplete")})");
                                beamClient.OnChunkRecieved += (chunkRequest, message, bytes, complete) =>
                                    Logger.Trace($"{logPrefix} {message}: relaying {bytes} bytes ({(complete ? "complete" : "incomplete")})");
                            }
                        }
                        beamClient.OnLoadUrlRequest += (a, httpRequest, httpResponse) =>
                        {
                            var logMessage = $"{logPrefix} {httpRequest?.Method} {httpRequest?.RequestUri}";
                            if (httpResponse == null) { Logger.Warn($"{logMessage}: Null response"); return; }
                            // Redirects and 400 responses are logged in their own format and
                            // return early, skipping the general line below. Redirects are logged
                            // only when logAllRequests is set, while a 400 is always warned with
                            // the request headers. Status 308 is written as a cast number.
                            switch (httpResponse.StatusCode)
                            {
                                case HttpStatusCode.MovedPermanently:
                                case HttpStatusCode.Redirect:
                                case HttpStatusCode.TemporaryRedirect:
                                case (HttpStatusCode)308: // Permanent Redirect
                                    if (logAllRequests) Logger.Info($"{logMessage}: {(int)httpResponse.StatusCode} {httpResponse.StatusDescription}, Location: {httpResponse.Headers[HttpResponseHeader.Location]}");
                                    return;
                                case HttpStatusCode.BadRequest:
                                    Logger.Warn($"{logMessage}: {(int)httpResponse.StatusCode} {httpResponse.StatusDescription}, Request Headers: {httpRequest?.Headers}");
                                    return;
                            }
                            // Every other status is logged only when logAllRequests is set, which
                            // is the case for device sessions.
                            if (logAllRequests == true) Logger.Info($"{logMessage}: {(int)httpResponse.StatusCode} {httpResponse.StatusDescription}, Content-Length: {httpResponse.ContentLength}, Content-Type: {httpResponse.ContentType}");
                        };
                        // The lambda's own request parameter hides the session request here, so
                        // the bracketed id is the chunked request's RequestId, not the session's.
                        beamClient.OnChunkedProgressUpdate += (chunkRequest, request, message, totalBytes)
                            => Logger.Info($"[{request?.RequestId}] {request?.Method} {request?.Path} {message}");

                        Logger.Info($"{logPrefix} Remote Device Link session started on {beamClient.BeamServer}\n" +
                                    $" * Local endpoint: {beamClient.Target}\n" +
                                    $" * Session expires {DateTimeOffset.Now.Add(sessionLimit)}, Inactivity timeout {inactivityTimeout}\n" +
                                    " * Accessible at: " + beamClient.PublicUrl.Authority);
                        // PublicUrl is set before the Connected status is published, so
                        // subscribers get the address together with the state change.
                        statusMessage.PublicUrl = beamClient.PublicUrl;
                        statusMessage.State = BeamConnectionState.Connected;
                        await Bus.Publish(statusMessage).ConfigureAwait(false);

                        // Manage Session
                        var endReason = await beamClient.WaitAsync(sessionLimit, inactivityTimeout, ApplicationExiting).ConfigureAwait(false);
                        Logger.Info($"{logPrefix} Remote Device Link session ended: {endReason}");
                        statusMessage.State = BeamConnectionState.Disconnected;
                        await Bus.Publish(statusMessage).ConfigureAwait(false);
                    }
                }
                catch (Exception e)
                {
                    // Reached by failures from parsing, DNS, BeamClient.Create, WaitAsync or a
                    // publish; the state becomes ErrorGeneral even if Connected was already
                    // published.
                    Logger.Warn($"{logPrefix} Remote Device Link session failed: {e.GetMessages()}");
                    Logger.Debug(e.ToString());
                    statusMessage.State = BeamConnectionState.ErrorGeneral;
                    statusMessage.ErrorMessage = e.GetMessages();
                    await Bus.Publish(statusMessage).ConfigureAwait(false);
                }
            }
            finally
            {
                // Removing the entry here means every exit path takes the session off the list,
                // including the early returns on rejection.
                ActiveSessions.Remove(statusMessage);
            }
        }

        /// <summary>
        /// No startup work is needed because sessions are started by the bus subscriptions set up
        /// in the constructor.
        /// </summary>
        protected override Task StartInternal()
        {
            return Task.FromResult(true);
        }

        public async Task<IPAddress> ResolveIpAsync(Uri uri)
        {
            if (string.IsNullOrEmpty(uri?.Host)) return null;
            if (IPAddress.TryParse(uri.Host, out IPAddress targetIp)) return targetIp;
            return await DnsClient.ResolveHostName(Logger, uri.Host).ConfigureAwait(false);
        }

        public static Uri LocalhostUri(int port)
        {
            if (port == 0) throw new ArgumentOutOfRangeException(nameof(port));
            return new Uri($"http://localhost:{port}/");
        }

        internal Task<bool?> CertificateValidationCallback(Uri sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            if (ActiveSessions.Any(x => x.Target?.Host.Equals(sender.Host, StringComparison.InvariantCultureIgnoreCase) == true))
            {
                Logger.Info($"SSL validation bypassed for {sender.Host} ({certificate?.Subject}; {sslPolicyErrors})");
                return Task.FromResult<bool?>(true);
            }
            return Task.FromResult<bool?>(null);
        }
    }
}

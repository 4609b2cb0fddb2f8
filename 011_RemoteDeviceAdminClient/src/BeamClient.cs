using Microsoft.AspNet.SignalR.Client;
using RemoteDeviceAdmin.Common;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace RemoteDeviceAdmin.Client
{
    public enum BeamSessionEndReason { SessionLimit, Inactivity, Cancelled, Disconnected }

    /// <summary>
    /// Relay client: connects to the relay server over SignalR, announces itself with a <see cref="ConnectionHandshake"/>
    /// and serves each <see cref="LoadUrlRequest"/> the relay forwards from a browser by an HTTP request to the local target,
    /// answering with a <see cref="LoadUrlResponseHeader"/> and acknowledged <see cref="LoadUrlResponseContent"/> chunks.
    /// Hub methods in both directions are named after the message types.
    /// </summary>
    public class BeamClient : IDisposable
    {
        public const string HubName = "BeamHub";

        private readonly HubConnection _connection;
        private readonly IHubProxy _hub;
        private readonly ConcurrentDictionary<string, PendingRequest> _requests = new ConcurrentDictionary<string, PendingRequest>();
        private readonly TaskCompletionSource<bool> _closed = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
        private DateTime _lastActivity = DateTime.UtcNow;

        public event Action<Exception> OnError;
        public event Action<StateChange> OnConnectionStateChange;
        public event Action<LoadUrlRequest, HttpWebRequest> OnLoadUrlRequestStarting;
        public event Action<LoadUrlRequest, HttpWebRequest, HttpWebResponse> OnLoadUrlRequest;
        public event Action<LoadUrlRequest, HttpWebRequest, HttpWebResponse, Exception> OnLoadUrlError;
        public event Action<LoadUrlRequest, HttpWebRequest, HttpWebResponse, int, bool> OnPacketSending;
        public event Action<LoadUrlRequestContent, string, int, bool> OnChunkRecieved;
        public event Action<LoadUrlRequestContent, LoadUrlRequest, string, long> OnChunkedProgressUpdate;

        private BeamClient(Uri target, BeamClientOptions options)
        {
            BeamServer = options.Server;
            Target = target;
            _connection = new HubConnection(options.Server.ToString());
            if (options.SignalrTraceWriter != null)
            {
                _connection.TraceWriter = options.SignalrTraceWriter;
                _connection.TraceLevel = TraceLevels.All;
            }
            _connection.JsonSerializer.Converters.Add(new ArraySegmentByteConverter(ArraySegmentByteConverter.EncodeFormat.Base64));
            _connection.StateChanged += s => OnConnectionStateChange?.Invoke(s);
            _connection.Error += e => OnError?.Invoke(e);
            _connection.Closed += () => _closed.TrySetResult(true);
            _hub = _connection.CreateHubProxy(HubName);
            _hub.On<LoadUrlRequest>(nameof(LoadUrlRequest), Receive);
            _hub.On<LoadUrlRequestContent>(nameof(LoadUrlRequestContent), ReceiveContent);
            _hub.On<AbortRequest>(nameof(AbortRequest), Abort);
        }

        public Uri BeamServer { get; }

        /// <summary>
        /// The local endpoint requests are served from; follows a redirect of the target to another scheme or port of its host.
        /// </summary>
        public Uri Target { get; private set; }

        public Uri PublicUrl { get; private set; }

        public static async Task<BeamClient> Create(string edgeId, Uri target, BeamClientOptions options)
        {
            var client = new BeamClient(target, options);
            try
            {
                await client._connection.Start().ConfigureAwait(false);
                var response = await client._hub.Invoke<ConnectionHandshakeResponse>(nameof(ConnectionHandshake), new ConnectionHandshake
                {
                    EdgeId = edgeId,
                    Hostname = Environment.MachineName,
                    Target = "Default",
                    SupportsStringId = true,
                    SupportsChunkedRequests = true,
                }).ConfigureAwait(false);
                client.PublicUrl = response.PublicUrl;
                return client;
            }
            catch
            {
                client.Dispose();
                throw;
            }
        }

        /// <summary>
        /// Serves requests until the session limit, the inactivity timeout, cancellation or the end of the connection.
        /// </summary>
        public async Task<BeamSessionEndReason> WaitAsync(TimeSpan sessionLimit, TimeSpan inactivityTimeout, CancellationToken cancellationToken)
        {
            var sessionEnd = DateTime.UtcNow + sessionLimit;
            while (true)
            {
                var now = DateTime.UtcNow;
                var inactiveEnd = _lastActivity + inactivityTimeout;
                if (now >= sessionEnd) return BeamSessionEndReason.SessionLimit;
                if (now >= inactiveEnd) return BeamSessionEndReason.Inactivity;
                var done = await Task.WhenAny(Task.Delay((sessionEnd < inactiveEnd ? sessionEnd : inactiveEnd) - now, cancellationToken), _closed.Task).ConfigureAwait(false);
                if (cancellationToken.IsCancellationRequested) return BeamSessionEndReason.Cancelled;
                if (done == _closed.Task) return BeamSessionEndReason.Disconnected;
            }
        }

        private void Receive(LoadUrlRequest request)
        {
            _lastActivity = DateTime.UtcNow;
            var pending = new PendingRequest(request);
            _requests[request.RequestId] = pending;
            if (request.Complete) Task.Run(() => Serve(pending));
        }

        private void ReceiveContent(LoadUrlRequestContent content)
        {
            _lastActivity = DateTime.UtcNow;
            if (!_requests.TryGetValue(content.RequestId, out var pending)) return;
            var request = pending.Request;
            var bytes = content.Body?.Length ?? 0;
            pending.Body.Write(content.Body ?? new byte[0], 0, bytes);
            OnChunkRecieved?.Invoke(content, $"{request.Method} {request.Path} request chunk {content.Chunk}", bytes, content.Complete);
            if (content.Complete)
            {
                OnChunkedProgressUpdate?.Invoke(content, request, $"request body received in {content.Chunk + 1} chunks", pending.Body.Length);
                Task.Run(() => Serve(pending));
            }
        }

        private void Abort(AbortRequest abort)
        {
            if (_requests.TryGetValue(abort.RequestId, out var pending))
            {
                pending.AbortReason = abort.Reason ?? "Aborted by the relay server";
                pending.HttpRequest?.Abort();
            }
        }

        private async Task Serve(PendingRequest pending)
        {
            var request = pending.Request;
            HttpWebRequest httpRequest = null;
            HttpWebResponse httpResponse = null;
            try
            {
                request.Headers?.FixRequestHeaders(PublicUrl, Target);
                httpRequest = pending.HttpRequest = CreateHttpRequest(request);
                OnLoadUrlRequestStarting?.Invoke(request, httpRequest);
                httpResponse = await GetResponseAsync(httpRequest, pending.Body.ToArray()).ConfigureAwait(false);
                OnLoadUrlRequest?.Invoke(request, httpRequest, httpResponse);
                if (httpResponse.IsLocationRedirect(out var location) && location.IsAbsoluteUri && location.Host == Target.Host)
                {
                    Target = new Uri(location.GetLeftPart(UriPartial.Authority) + "/");
                }
                await Send(pending, httpResponse.ToLoadUrlResponseHeader(request.RequestId, Target)).ConfigureAwait(false);

                using (var stream = httpResponse.GetResponseStream())
                {
                    var buffer = new byte[Constants.MaxBytesPerMessage];
                    int count;
                    do
                    {
                        count = 0;
                        for (int read = -1; read != 0 && count < buffer.Length; count += read)
                        {
                            read = await stream.ReadAsync(buffer, count, buffer.Length - count).ConfigureAwait(false);
                        }
                        var complete = count < buffer.Length;
                        OnPacketSending?.Invoke(request, httpRequest, httpResponse, count, complete);
                        await Send(pending, new LoadUrlResponseContent { RequestId = request.RequestId, Complete = complete, Content = buffer.ToArraySegment(count) }).ConfigureAwait(false);
                    }
                    while (count == buffer.Length);
                }
            }
            catch (Exception e)
            {
                if (pending.AbortReason != null && !(e is RequestAbortedException))
                {
                    e = new RequestAbortedException(request, pending.AbortReason);
                }
                OnLoadUrlError?.Invoke(request, httpRequest, httpResponse, e);
                if (pending.AbortReason == null)
                {
                    try
                    {
                        await Send(pending, new LoadUrlResponseError { RequestId = request.RequestId, Complete = true, ErrorMessage = e.Message }).ConfigureAwait(false);
                    }
                    catch (Exception sendError)
                    {
                        OnError?.Invoke(sendError);
                    }
                }
            }
            finally
            {
                httpResponse?.Close();
                _requests.TryRemove(request.RequestId, out _);
            }
        }

        private HttpWebRequest CreateHttpRequest(LoadUrlRequest request)
        {
            var httpRequest = WebRequest.CreateHttp(Target.GetLeftPart(UriPartial.Authority) + "/" + request.Path?.TrimStart('/'));
            httpRequest.Method = request.Method?.Method ?? "GET";
            httpRequest.AllowAutoRedirect = false;
            if (request.Headers == null) return httpRequest;
            foreach (var header in request.Headers)
            {
                var value = string.Join(", ", header.Value);
                switch (header.Key.ToLowerInvariant())
                {
                    case "host":
                    case "connection":
                    case "keep-alive":
                    case "proxy-connection":
                    case "content-length":
                    case "transfer-encoding":
                    case "expect":
                    case "date":
                    case "range":
                    case "if-modified-since":
                        break; // set by HttpWebRequest itself, or not passed on
                    case "accept":
                        httpRequest.Accept = value;
                        break;
                    case "content-type":
                        httpRequest.ContentType = value;
                        break;
                    case "referer":
                        httpRequest.Referer = value;
                        break;
                    case "user-agent":
                        httpRequest.UserAgent = value;
                        break;
                    default:
                        foreach (var item in header.Value) httpRequest.Headers.Add(header.Key, item);
                        break;
                }
            }
            return httpRequest;
        }

        private static async Task<HttpWebResponse> GetResponseAsync(HttpWebRequest httpRequest, byte[] body)
        {
            if (body.Length > 0)
            {
                using (var stream = await httpRequest.GetRequestStreamAsync().ConfigureAwait(false))
                {
                    await stream.WriteAsync(body, 0, body.Length).ConfigureAwait(false);
                }
            }
            try
            {
                return (HttpWebResponse)await httpRequest.GetResponseAsync().ConfigureAwait(false);
            }
            catch (WebException e) when (e.Response is HttpWebResponse response)
            {
                return response; // an error status is relayed like any other answer
            }
        }

        /// <summary>
        /// Sends a response message and waits for the relay's acknowledgement (the hub call's completion).
        /// </summary>
        private async Task Send(PendingRequest pending, LoadUrlResponse message)
        {
            if (pending.AbortReason != null) throw new RequestAbortedException(pending.Request, pending.AbortReason);
            var method = message.GetType().Name;
            var ack = _hub.Invoke(method, message);
            if (await Task.WhenAny(ack, Task.Delay(Constants.MaxAckTimeout)).ConfigureAwait(false) != ack)
            {
                throw new TimeoutException($"{method} of request {message.RequestId} was not acknowledged within {Constants.MaxAckTimeout} ms");
            }
            await ack.ConfigureAwait(false);
            _lastActivity = DateTime.UtcNow;
        }

        public void Dispose()
        {
            foreach (var pending in _requests.Values) pending.HttpRequest?.Abort();
            _connection.Dispose();
        }

        private class PendingRequest
        {
            public PendingRequest(LoadUrlRequest request)
            {
                Request = request;
                Body.Write(request.Body ?? new byte[0], 0, request.Body?.Length ?? 0);
            }

            public LoadUrlRequest Request { get; }

            public MemoryStream Body { get; } = new MemoryStream();

            public HttpWebRequest HttpRequest { get; set; }

            public string AbortReason { get; set; }
        }
    }
}

// Stand-in for the remote device admin relay server: a minimal ASP.NET SignalR 2 server (JSON protocol, long-polling
// transport) on System.Net.HttpListener, bound to 127.0.0.1 only, plain http.
//   usage: mono RemoteDeviceAdminRelay.exe PORT [requestTimeoutSeconds=60]
// The client (BeamClient) connects to http://127.0.0.1:PORT/ (SignalR at /signalr, hub "BeamHub") and invokes
// ConnectionHandshake; the answer carries the session's own public URL, http://127.0.0.1:FREEPORT/. A browser's request
// on that URL goes to the client as LoadUrlRequest (its body in LoadUrlRequestContent chunks of at most
// Constants.MaxBytesPerMessage bytes); the client's LoadUrlResponseHeader/Content/Error calls are written to the browser
// and acknowledged once written. A request the client leaves unanswered for the timeout gets an AbortRequest and a 504.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RemoteDeviceAdmin.Common;

namespace RemoteDeviceAdminRelay
{
    public class Relay : IDisposable
    {
        public const string HubName = "BeamHub";
        static readonly JsonSerializer Json = JsonSerializer.Create(new JsonSerializerSettings { Converters = { new ArraySegmentByteConverter() } });
        readonly HttpListener _listener = new HttpListener();
        readonly ConcurrentDictionary<string, Session> _sessions = new ConcurrentDictionary<string, Session>();
        readonly TimeSpan _requestTimeout;

        public Relay(int port, TimeSpan requestTimeout)
        {
            Url = new Uri($"http://127.0.0.1:{port}/");
            _requestTimeout = requestTimeout;
            _listener.Prefixes.Add(Url.ToString());
        }

        public Uri Url { get; }

        static int Main(string[] args)
        {
            using (var relay = new Relay(int.Parse(args[0]), TimeSpan.FromSeconds(args.Length > 1 ? int.Parse(args[1]) : Constants.DefaultHttpConnectionTimeout)))
            {
                relay.Start();
                Log($"Relay listening on {relay.Url} (SignalR at {relay.Url}signalr, hub {HubName})");
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }

        static void Log(string s) { lock (Json) Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] {s}"); }

        public void Start()
        {
            _listener.Start();
            Accept(_listener, HandleSignalr);
        }

        public void Dispose()
        {
            _listener.Close();
            foreach (var session in _sessions.Values) session.Close();
        }

        static async void Accept(HttpListener listener, Func<HttpListenerContext, Task> handle)
        {
            while (true)
            {
                HttpListenerContext ctx;
                try { ctx = await listener.GetContextAsync().ConfigureAwait(false); }
                catch (Exception) { return; } // listener closed
                _ = Task.Run(async () =>
                {
                    try { await handle(ctx).ConfigureAwait(false); }
                    catch (Exception e)
                    {
                        Log($"error handling {ctx.Request.Url}: {e.GetBaseException().Message}");
                        try { Reply(ctx.Response, 500, JsonConvert.SerializeObject(new { Error = e.Message })); } catch { }
                    }
                });
            }
        }

        static void Reply(HttpListenerResponse res, int status, string body, string contentType = "application/json; charset=UTF-8")
        {
            var bytes = Encoding.UTF8.GetBytes(body);
            res.StatusCode = status;
            res.ContentType = contentType;
            res.Headers["Cache-Control"] = "no-cache";
            res.ContentLength64 = bytes.Length;
            res.OutputStream.Write(bytes, 0, bytes.Length);
            res.OutputStream.Close();
        }

        // SignalR endpoints: negotiate, connect, reconnect, start, poll, send, abort, ping (long polling only).
        async Task HandleSignalr(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            var res = ctx.Response;
            var segs = req.Url.AbsolutePath.Trim('/').Split('/');
            var action = segs.Last().ToLowerInvariant();
            var q = req.QueryString;
            if (segs[0].ToLowerInvariant() != "signalr") { Reply(res, 404, "{\"Error\":\"not found\"}"); return; }
            if (action == "negotiate")
            {
                var session = new Session { Id = Guid.NewGuid().ToString(), Token = Guid.NewGuid().ToString("N") };
                _sessions[session.Token] = session;
                Reply(res, 200, new JObject
                {
                    ["Url"] = "/signalr", ["ConnectionToken"] = session.Token, ["ConnectionId"] = session.Id,
                    ["KeepAliveTimeout"] = 20.0, ["DisconnectTimeout"] = 30.0, ["ConnectionTimeout"] = 110.0,
                    ["TryWebSockets"] = false, ["ProtocolVersion"] = q["clientProtocol"] ?? "1.5",
                    ["TransportConnectTimeout"] = 5.0, ["LongPollDelay"] = 0.0
                }.ToString(Formatting.None));
                return;
            }
            if (action == "ping") { Reply(res, 200, "{\"Response\":\"pong\"}"); return; }
            if (q["connectionToken"] == null || !_sessions.TryGetValue(q["connectionToken"], out var conn))
            { Reply(res, 403, "{\"Error\":\"unknown or missing connectionToken\"}"); return; }
            if ((action == "connect" || action == "reconnect") && q["transport"] != "longPolling")
            { Reply(res, 400, "{\"Error\":\"only longPolling is served\"}"); return; }
            long.TryParse(q["messageId"], out var messageId);
            switch (action)
            {
                case "connect":
                    Reply(res, 200, new JObject { ["C"] = conn.Cursor.ToString(), ["S"] = 1, ["M"] = new JArray() }.ToString(Formatting.None));
                    return;
                case "start":
                    Reply(res, 200, "{\"Response\":\"started\"}");
                    return;
                case "reconnect":
                case "poll":
                    {
                        var (cursor, msgs) = await conn.Take(messageId, TimeSpan.FromSeconds(action == "poll" ? 30 : 0)).ConfigureAwait(false);
                        var o = new JObject { ["C"] = cursor.ToString(), ["M"] = new JArray(msgs) };
                        if (conn.Closed) o["D"] = 1;
                        Reply(res, 200, o.ToString(Formatting.None));
                        return;
                    }
                case "abort":
                    if (_sessions.TryRemove(conn.Token, out _)) conn.Close();
                    Log($"session {conn.Id} ended by the client");
                    Reply(res, 200, "");
                    return;
                case "send":
                    {
                        string body;
                        using (var r = new StreamReader(req.InputStream, Encoding.UTF8)) body = r.ReadToEnd();
                        var data = body.Split('&').Where(p => p.StartsWith("data=")).Select(p => Uri.UnescapeDataString(p.Substring(5).Replace('+', ' '))).First();
                        var msg = JObject.Parse(data);
                        JToken result;
                        try { result = new JObject { ["I"] = msg["I"], ["R"] = await Invoke(conn, (string)msg["M"], (JArray)msg["A"]).ConfigureAwait(false) }; }
                        catch (Exception e) { result = new JObject { ["I"] = msg["I"], ["E"] = e.Message }; }
                        Reply(res, 200, result.ToString(Formatting.None));
                        return;
                    }
                default:
                    Reply(res, 404, "{\"Error\":\"unknown action\"}");
                    return;
            }
        }

        // Client-to-server hub methods; the reply (sent once this returns) is the acknowledgement.
        async Task<JToken> Invoke(Session session, string method, JArray a)
        {
            switch (method)
            {
                case nameof(ConnectionHandshake):
                    {
                        var handshake = a[0].ToObject<ConnectionHandshake>(Json);
                        session.Start(HandlePublic);
                        Log($"session {session.Id}: {handshake} -> {session.PublicUrl}");
                        return JToken.FromObject(new ConnectionHandshakeResponse { PublicUrl = session.PublicUrl, SubdomainIdentifier = session.Id }, Json);
                    }
                case nameof(LoadUrlResponseHeader):
                    {
                        var header = a[0].ToObject<LoadUrlResponseHeader>(Json);
                        var pending = session.Find(header.RequestId);
                        var res = pending.Response;
                        res.StatusCode = (int)header.StatusCode;
                        res.StatusDescription = header.ReasonPhrase ?? header.StatusCode.ToString();
                        foreach (var h in header.Headers ?? new Dictionary<string, string[]>())
                        {
                            switch (h.Key.ToLowerInvariant())
                            {
                                case "content-length": res.ContentLength64 = long.Parse(h.Value[0]); break;
                                case "content-type": res.ContentType = h.Value[0]; break;
                                case "transfer-encoding": case "connection": case "keep-alive": break;
                                default: foreach (var v in h.Value) res.AppendHeader(h.Key, v); break;
                            }
                        }
                        pending.HeaderSent = true;
                        pending.LastSeen = DateTime.UtcNow;
                        Log($"{pending.Line} -> {(int)header.StatusCode} {header.ReasonPhrase}");
                        return true;
                    }
                case nameof(LoadUrlResponseContent):
                    {
                        var content = a[0].ToObject<LoadUrlResponseContent>(Json);
                        var pending = session.Find(content.RequestId);
                        if (!pending.HeaderSent) throw new InvalidOperationException($"content before header for request {content.RequestId}");
                        if (content.Content is ArraySegment<byte> c)
                            await pending.Response.OutputStream.WriteAsync(c.Array, c.Offset, c.Count).ConfigureAwait(false);
                        pending.LastSeen = DateTime.UtcNow;
                        if (content.Complete) pending.Finish(p => p.Response.Close());
                        return true;
                    }
                case nameof(LoadUrlResponseError):
                    {
                        var error = a[0].ToObject<LoadUrlResponseError>(Json);
                        var pending = session.Find(error.RequestId);
                        Log($"{pending.Line} -> error: {error.ErrorMessage}");
                        pending.Finish(p => { if (p.HeaderSent) p.Response.Abort(); else Reply(p.Response, 502, error.ErrorMessage ?? "", "text/plain; charset=UTF-8"); });
                        return true;
                    }
                default:
                    throw new InvalidOperationException($"'{method}' method could not be resolved.");
            }
        }

        // A browser's request on a session's public URL, relayed to the client.
        async Task HandlePublic(Session session, HttpListenerContext ctx)
        {
            var req = ctx.Request;
            var pending = new Pending { Id = Guid.NewGuid().ToString("N"), Response = ctx.Response, Line = $"[{session.Id}] {req.HttpMethod} {req.Url.PathAndQuery}" };
            session.Requests[pending.Id] = pending;
            byte[] body;
            using (var ms = new MemoryStream()) { await req.InputStream.CopyToAsync(ms).ConfigureAwait(false); body = ms.ToArray(); }
            var max = Constants.MaxBytesPerMessage;
            session.Enqueue(nameof(LoadUrlRequest), new LoadUrlRequest
            {
                RequestId = pending.Id, Path = req.Url.PathAndQuery, Method = new HttpMethod(req.HttpMethod),
                Headers = req.Headers.AllKeys.ToDictionary(k => k, k => req.Headers.GetValues(k)),
                Body = body.Take(max).ToArray(), Chunk = 0, Complete = body.Length <= max
            });
            for (int chunk = 1, offset = max; offset < body.Length; chunk++, offset += max)
                session.Enqueue(nameof(LoadUrlRequestContent), new LoadUrlRequestContent
                { RequestId = pending.Id, Body = body.Skip(offset).Take(max).ToArray(), Chunk = chunk, Complete = offset + max >= body.Length });
            Log($"{pending.Line} ({body.Length} bytes) -> client");
            try
            {
                await WaitForAnswer(session, pending).ConfigureAwait(false);
            }
            finally
            {
                session.Requests.TryRemove(pending.Id, out _);
            }
        }

        async Task WaitForAnswer(Session session, Pending pending)
        {
            while (true)
            {
                var left = pending.LastSeen + _requestTimeout - DateTime.UtcNow;
                if (left > TimeSpan.Zero && await Task.WhenAny(pending.Done.Task, Task.Delay(left)).ConfigureAwait(false) == pending.Done.Task) return;
                if (pending.Done.Task.IsCompleted) return;
                if (DateTime.UtcNow - pending.LastSeen < _requestTimeout) continue;
                session.Enqueue(nameof(AbortRequest), new AbortRequest { RequestId = pending.Id, Reason = $"No answer within {_requestTimeout.TotalSeconds} s" });
                Log($"{pending.Line} -> timed out, aborted");
                pending.Finish(p => { if (p.HeaderSent) p.Response.Abort(); else Reply(p.Response, 504, "The device did not answer in time", "text/plain; charset=UTF-8"); });
                return;
            }
        }

        class Pending
        {
            public string Id, Line;
            public HttpListenerResponse Response;
            public bool HeaderSent;
            public DateTime LastSeen = DateTime.UtcNow;
            public readonly TaskCompletionSource<bool> Done = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);

            public void Finish(Action<Pending> end)
            {
                lock (this)
                {
                    if (Done.Task.IsCompleted) return;
                    try { end(this); } catch (Exception) { }
                    Done.TrySetResult(true);
                }
            }
        }

        class Session
        {
            public string Id, Token;
            public Uri PublicUrl;
            public bool Closed;
            public readonly ConcurrentDictionary<string, Pending> Requests = new ConcurrentDictionary<string, Pending>();
            readonly List<KeyValuePair<long, JToken>> _messages = new List<KeyValuePair<long, JToken>>();
            TaskCompletionSource<bool> _signal = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
            HttpListener _public;

            public long Cursor { get; private set; }

            public void Start(Func<Session, HttpListenerContext, Task> handle)
            {
                if (_public != null) return;
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                var port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
                PublicUrl = new Uri($"http://127.0.0.1:{port}/");
                _public = new HttpListener();
                _public.Prefixes.Add(PublicUrl.ToString());
                _public.Start();
                Accept(_public, ctx => handle(this, ctx));
            }

            public Pending Find(string requestId) =>
                Requests.TryGetValue(requestId ?? "", out var pending) && !pending.Done.Task.IsCompleted ? pending : throw new InvalidOperationException($"unknown request {requestId}");

            public void Enqueue(string method, object arg)
            {
                var msg = new JObject { ["H"] = HubName, ["M"] = method, ["A"] = new JArray(JToken.FromObject(arg, Json)) };
                lock (_messages)
                {
                    _messages.Add(new KeyValuePair<long, JToken>(++Cursor, msg));
                    Wake();
                }
            }

            // Messages after 'after' (waiting up to timeout for one); those up to 'after' were received and are dropped.
            public async Task<(long, JToken[])> Take(long after, TimeSpan timeout)
            {
                Task wait;
                lock (_messages)
                {
                    _messages.RemoveAll(m => m.Key <= after);
                    wait = _messages.Count > 0 || Closed ? Task.CompletedTask : _signal.Task;
                }
                await Task.WhenAny(wait, Task.Delay(timeout)).ConfigureAwait(false);
                lock (_messages) return (Cursor, _messages.Select(m => m.Value).ToArray());
            }

            void Wake()
            {
                var signal = _signal;
                _signal = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
                signal.TrySetResult(true);
            }

            public void Close()
            {
                lock (_messages) { Closed = true; Wake(); }
                _public?.Close();
                foreach (var pending in Requests.Values) pending.Finish(p => p.Response.Abort());
            }
        }
    }
}

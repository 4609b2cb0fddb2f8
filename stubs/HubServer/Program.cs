// Stand-in for the IXMEBEX hub server: a minimal ASP.NET SignalR 2 server (JSON protocol, long-polling and
// serverSentEvents transports) on System.Net.HttpListener, bound to 127.0.0.1 only, plain http.
//   usage: mono HubServer.exe [port=18080] [uploadDir=./uploads] [KEY,KEY…: shared keys issued before this run]
// Endpoints (under /dcahub/signalr): negotiate, connect, reconnect, start, send, poll, abort, ping;
// POST /dcahub/logupload and /dcahub/fileupload save the uploaded file into uploadDir; GET /config is a plain page
// listing the connected clients.
// Hub "IxmebexHub": every client invocation is logged as one JSON line on stdout and acknowledged with {"I":id,"R":...};
// "Handshake" is answered with a HandshakeResponse (result and "HandshakeResponse" client call) whose ConfigUrl is
// this server's /config, with a fresh 40-hex-char SharedKey when the request carries a Pin and no valid shared key yet;
// a request signed with a shared key that this run neither issued nor was given is refused (NotAuthorized).
// Each stdin line "METHOD JSON-ARGS-ARRAY" (e.g. LogMessage ["hello"]) is sent to every connected client.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace HubServer
{
    internal class Conn
    {
        public string Id, Token, Transport;
        public readonly object Lk = new object();
        public readonly List<KeyValuePair<long, JToken>> Msgs = new List<KeyValuePair<long, JToken>>();
        public long Seq;
        public bool Closed;
        public DateTime LastSeen = DateTime.UtcNow;

        public void Enqueue(JToken msg)
        {
            lock (Lk)
            {
                Msgs.Add(new KeyValuePair<long, JToken>(++Seq, msg));
                if (Msgs.Count > 1000) Msgs.RemoveRange(0, Msgs.Count - 1000);
                Monitor.PulseAll(Lk);
            }
        }

        // Waits until a message newer than 'after' exists (or timeout / close); returns messages and the new cursor.
        public List<JToken> Take(long after, TimeSpan timeout, out long cursor)
        {
            var until = DateTime.UtcNow + timeout;
            lock (Lk)
            {
                while (!Closed && Seq <= after)
                {
                    var left = until - DateTime.UtcNow;
                    if (left <= TimeSpan.Zero) break;
                    Monitor.Wait(Lk, left);
                }
                cursor = Seq;
                return Msgs.Where(m => m.Key > after).Select(m => m.Value).ToList();
            }
        }

        public void Close() { lock (Lk) { Closed = true; Monitor.PulseAll(Lk); } }
    }

    internal static class Program
    {
        const string HubName = "IxmebexHub";
        const string DefaultHandshakeKey = "ACTIVATION_KEY_PLACEHOLDER_000000"; // the engine's HandshakeHelper.ActivationKey
        static readonly ConcurrentDictionary<string, Conn> Conns = new ConcurrentDictionary<string, Conn>();
        static readonly ConcurrentDictionary<string, bool> IssuedKeys = new ConcurrentDictionary<string, bool>();
        static readonly object OutLock = new object();
        static string UploadDir;
        static string ConfigUrl;

        static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18080;
            UploadDir = Path.GetFullPath(args.Length > 1 ? args[1] : "uploads");
            Directory.CreateDirectory(UploadDir);
            foreach (var key in (args.Length > 2 ? args[2] : "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                IssuedKeys[key] = true;   // shared keys issued before this run
            ThreadPool.SetMinThreads(64, 64);
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            ConfigUrl = $"http://127.0.0.1:{port}/config";
            listener.Start();
            Log($"HubServer listening on http://127.0.0.1:{port}/dcahub, uploads -> {UploadDir}");
            new Thread(StdinLoop) { IsBackground = true }.Start();
            new Thread(Reaper) { IsBackground = true }.Start();
            while (true)
            {
                var ctx = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
        }

        static void Log(string s) { lock (OutLock) Console.Error.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] {s}"); }

        static void Out(JObject o)
        {
            lock (OutLock) { Console.Out.WriteLine(o.ToString(Formatting.None)); Console.Out.Flush(); }
        }

        static void StdinLoop()
        {
            string line;
            while ((line = Console.In.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length == 0) continue;
                var sp = line.IndexOfAny(new[] { ' ', '\t' });
                var method = sp < 0 ? line : line.Substring(0, sp);
                JArray a;
                try { a = sp < 0 ? new JArray() : JArray.Parse(line.Substring(sp + 1)); }
                catch (Exception e) { Log($"stdin: bad JSON args array: {e.Message}"); continue; }
                var live = Conns.Values.Where(c => !c.Closed).ToList();
                foreach (var c in live) c.Enqueue(HubMsg(method, a));
                Log($"sent {method} to {live.Count} client(s)");
            }
            Log("stdin closed; no more server-to-client messages from the console");
        }

        static void Reaper()
        {
            while (true)
            {
                Thread.Sleep(10000);
                foreach (var c in Conns.Values.Where(c => c.Transport == "longPolling" && DateTime.UtcNow - c.LastSeen > TimeSpan.FromSeconds(90)).ToList())
                    Drop(c, "timed out");
            }
        }

        static void Drop(Conn c, string why)
        {
            if (Conns.TryRemove(c.Token, out _)) { c.Close(); Log($"connection {c.Id} {why}"); }
        }

        static JObject HubMsg(string method, JArray a) => new JObject { ["H"] = HubName, ["M"] = method, ["A"] = a };

        static void Handle(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            var res = ctx.Response;
            try
            {
                var path = req.Url.AbsolutePath.TrimEnd('/').ToLowerInvariant();
                Log($"{req.HttpMethod} {req.Url.PathAndQuery}");
                if (path == "/config")
                {
                    var clients = string.Concat(Conns.Values.Where(c => !c.Closed).Select(c => $"<li>{c.Id} ({c.Transport})</li>"));
                    Reply(res, 200, $"<!DOCTYPE html><html><head><title>Hub stand-in configuration</title></head><body><h1>Hub stand-in configuration</h1><p>Connected clients:</p><ul>{clients}</ul></body></html>", "text/html; charset=UTF-8");
                    return;
                }
                var action = path.StartsWith("/dcahub/signalr/") ? path.Substring("/dcahub/signalr/".Length)
                    : path == "/dcahub/logupload" || path == "/dcahub/fileupload" ? path.Substring("/dcahub/".Length) : null;
                if (action == null) { Reply(res, 404, "{\"Error\":\"not found\"}"); return; }
                var q = req.QueryString;
                var transport = q["transport"] ?? "";
                Conn conn = null;
                var token = q["connectionToken"];
                if (token != null && Conns.TryGetValue(token, out conn)) conn.LastSeen = DateTime.UtcNow;
                switch (action)
                {
                    case "negotiate":
                        {
                            var id = Guid.NewGuid().ToString();
                            var tok = Guid.NewGuid().ToString("N");
                            Conns[tok] = new Conn { Id = id, Token = tok };
                            Reply(res, 200, new JObject
                            {
                                ["Url"] = "/dcahub/signalr", ["ConnectionToken"] = tok, ["ConnectionId"] = id,
                                ["KeepAliveTimeout"] = 20.0, ["DisconnectTimeout"] = 30.0, ["ConnectionTimeout"] = 110.0,
                                ["TryWebSockets"] = false, ["ProtocolVersion"] = q["clientProtocol"] ?? "1.5",
                                ["TransportConnectTimeout"] = 5.0, ["LongPollDelay"] = 0.0
                            }.ToString(Formatting.None));
                            Log($"negotiated connection {id}");
                            return;
                        }
                    case "ping":
                        Reply(res, 200, "{\"Response\":\"pong\"}"); return;
                    case "logupload":
                    case "fileupload":
                        Upload(action, req, res); return;
                }
                if (conn == null) { Reply(res, 403, "{\"Error\":\"unknown or missing connectionToken\"}"); return; }
                long.TryParse(q["messageId"], out var messageId);
                switch (action)
                {
                    case "connect":
                    case "reconnect":
                        conn.Transport = transport;
                        if (action == "connect") Log($"connection {conn.Id} connected via {transport}");
                        if (transport == "serverSentEvents") { Sse(conn, res, action == "connect", messageId); return; }
                        if (action == "connect") { Reply(res, 200, new JObject { ["C"] = conn.Seq.ToString(), ["S"] = 1, ["M"] = new JArray() }.ToString(Formatting.None)); return; }
                        goto case "poll";
                    case "poll":
                        {
                            var msgs = conn.Take(messageId, TimeSpan.FromSeconds(action == "poll" ? 30 : 0), out var cursor);
                            var o = new JObject { ["C"] = cursor.ToString(), ["M"] = new JArray(msgs) };
                            if (conn.Closed) o["D"] = 1;
                            Reply(res, 200, o.ToString(Formatting.None));
                            return;
                        }
                    case "start":
                        Reply(res, 200, "{\"Response\":\"started\"}"); return;
                    case "abort":
                        Drop(conn, "aborted by client");
                        Reply(res, 200, ""); return;
                    case "send":
                        {
                            string body;
                            using (var r = new StreamReader(req.InputStream, Encoding.UTF8)) body = r.ReadToEnd();
                            var data = body.Split('&').Where(p => p.StartsWith("data=")).Select(p => Uri.UnescapeDataString(p.Substring(5).Replace('+', ' '))).FirstOrDefault();
                            var result = data == null ? null : Invoke(conn, JObject.Parse(data));
                            Reply(res, 200, result?.ToString(Formatting.None) ?? "");
                            return;
                        }
                    default:
                        Reply(res, 404, "{\"Error\":\"unknown action\"}"); return;
                }
            }
            catch (Exception e)
            {
                Log($"error handling {req.Url}: {e}");
                try { Reply(res, 500, JsonConvert.SerializeObject(new { Error = e.Message })); } catch { }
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

        static void Sse(Conn conn, HttpListenerResponse res, bool connect, long cursor)
        {
            res.StatusCode = 200;
            res.ContentType = "text/event-stream";
            res.Headers["Cache-Control"] = "no-cache";
            res.SendChunked = true;
            var s = res.OutputStream;
            Action<string> write = d => { var b = Encoding.UTF8.GetBytes("data: " + d + "\n\n"); s.Write(b, 0, b.Length); s.Flush(); };
            try
            {
                write("initialized");
                if (connect) { cursor = conn.Seq; write(new JObject { ["C"] = cursor.ToString(), ["S"] = 1, ["M"] = new JArray() }.ToString(Formatting.None)); }
                while (!conn.Closed)
                {
                    var msgs = conn.Take(cursor, TimeSpan.FromSeconds(10), out var c);
                    conn.LastSeen = DateTime.UtcNow;
                    if (msgs.Count == 0) { write("{}"); continue; }
                    cursor = c;
                    write(new JObject { ["C"] = c.ToString(), ["M"] = new JArray(msgs) }.ToString(Formatting.None));
                }
            }
            catch (Exception e) { Log($"SSE stream of {conn.Id} ended: {e.GetBaseException().Message}"); }
            finally { try { s.Close(); } catch { } }
            if (!conn.Closed) Drop(conn, "SSE stream closed");
        }

        static JObject Invoke(Conn conn, JObject msg)
        {
            var hub = (string)msg["H"];
            var method = (string)msg["M"];
            var a = msg["A"] as JArray ?? new JArray();
            var id = msg["I"];
            Out(new JObject { ["time"] = DateTime.UtcNow.ToString("o"), ["connectionId"] = conn.Id, ["hub"] = hub, ["method"] = method, ["args"] = a, ["id"] = id });
            if (!string.Equals(hub, HubName, StringComparison.OrdinalIgnoreCase))
                return new JObject { ["I"] = id, ["E"] = $"'{hub}' Hub could not be resolved." };
            JToken r = true;
            if (string.Equals(method, "Handshake", StringComparison.OrdinalIgnoreCase))
            {
                r = Handshake(a);
                conn.Enqueue(HubMsg("HandshakeResponse", new JArray(r)));
            }
            return new JObject { ["I"] = id, ["R"] = r };
        }

        // Engine form: Handshake(bool activationRequired, string jwt) - JWT (HS384) signed with the shared key, or with the
        // default key when activating.
        static JObject Handshake(JArray a)
        {
            string pin = null; bool validKey = false, unknownKey = false;
            foreach (var arg in a)
            {
                if (arg.Type == JTokenType.String && ((string)arg).Count(ch => ch == '.') == 2)
                {
                    var parts = ((string)arg).Split('.');
                    try
                    {
                        var payload = JObject.Parse(Encoding.UTF8.GetString(B64Url(parts[1])));
                        pin = pin ?? (string)payload.GetValue("Pin", StringComparison.OrdinalIgnoreCase);
                        validKey |= IssuedKeys.Keys.Any(k => Sign(parts[0] + "." + parts[1], k) == parts[2]);
                        unknownKey = !validKey && Sign(parts[0] + "." + parts[1], DefaultHandshakeKey) != parts[2];
                    }
                    catch (Exception e) { Log($"Handshake: cannot decode JWT: {e.Message}"); }
                }
            }
            string sharedKey = null;
            if (!string.IsNullOrWhiteSpace(pin) && !validKey && !unknownKey)
            {
                var bytes = new byte[20];
                using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(bytes);
                sharedKey = string.Concat(bytes.Select(b => b.ToString("x2")));
                IssuedKeys[sharedKey] = true;
            }
            Log($"Handshake: pin={(pin ?? "-")} validKey={validKey} -> {(unknownKey ? "refused: signed with a key this hub does not know" : sharedKey != null ? "new SharedKey issued" : "accepted")}");
            return new JObject
            {
                ["HubVersion"] = "2.4.2-stub", ["ErrorMessage"] = unknownKey ? "Not authorized: unknown shared key" : null, ["SharedKey"] = sharedKey,
                ["ConfigUrl"] = ConfigUrl, ["DisconnectReason"] = unknownKey ? "NotAuthorized" : null, ["Successful"] = !unknownKey
            };
        }

        static byte[] B64Url(string s)
        {
            s = s.Replace('-', '+').Replace('_', '/');
            return Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length % 4) % 4, '='));
        }

        static string Sign(string input, string key)
        {
            using (var h = new HMACSHA384(Encoding.UTF8.GetBytes(key)))
                return Convert.ToBase64String(h.ComputeHash(Encoding.ASCII.GetBytes(input))).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        static void Upload(string kind, HttpListenerRequest req, HttpListenerResponse res)
        {
            if (req.HttpMethod != "POST") { Reply(res, 405, "{\"Error\":\"POST only\"}"); return; }
            byte[] body;
            using (var ms = new MemoryStream()) { req.InputStream.CopyTo(ms); body = ms.ToArray(); }
            var cd = req.Headers["Content-Disposition"] ?? "";
            string Param(string n) { var m = Regex.Match(cd, @"(?:^|;)\s*" + Regex.Escape(n) + @"\s*=\s*(""([^""]*)""|[^;]*)", RegexOptions.IgnoreCase); return m.Success ? (m.Groups[2].Success ? m.Groups[2].Value : m.Groups[1].Value).Trim() : null; }
            var parts = new List<KeyValuePair<string, byte[]>>(); // (part headers, content)
            var bm = Regex.Match(req.ContentType ?? "", @"boundary=""?([^"";]+)""?", RegexOptions.IgnoreCase);
            if (bm.Success)
            {
                var enc = Encoding.GetEncoding("ISO-8859-1"); // byte-preserving
                var text = enc.GetString(body);
                var delim = "--" + bm.Groups[1].Value;
                foreach (var chunk in text.Split(new[] { delim }, StringSplitOptions.None).Skip(1))
                {
                    if (chunk.StartsWith("--")) break;
                    var hdrEnd = chunk.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                    if (hdrEnd < 0) continue;
                    var content = chunk.Substring(hdrEnd + 4);
                    if (content.EndsWith("\r\n")) content = content.Substring(0, content.Length - 2);
                    parts.Add(new KeyValuePair<string, byte[]>(chunk.Substring(0, hdrEnd), enc.GetBytes(content)));
                }
            }
            else parts.Add(new KeyValuePair<string, byte[]>("", body));
            string fileName = Param("filename");
            if (string.IsNullOrEmpty(fileName) && parts.Count > 0)
            {
                var m = Regex.Match(parts[0].Key, @"filename\s*=\s*""?([^"";\r\n]+)""?", RegexOptions.IgnoreCase);
                if (m.Success) fileName = m.Groups[1].Value;
            }
            fileName = Path.GetFileName(string.IsNullOrWhiteSpace(fileName) ? $"{kind}-{DateTime.UtcNow:yyyyMMdd-HHmmss-fff}.bin" : fileName.Replace('\\', '/'));
            foreach (var ch in Path.GetInvalidFileNameChars()) fileName = fileName.Replace(ch, '_');
            var path = Path.Combine(UploadDir, fileName);
            File.WriteAllBytes(path, parts.Count > 0 ? parts[0].Value : new byte[0]);
            string context = parts.Count > 1 ? Encoding.UTF8.GetString(parts[1].Value) : null;
            if (context != null) File.WriteAllText(path + ".context.txt", context);
            Out(new JObject
            {
                ["time"] = DateTime.UtcNow.ToString("o"), ["upload"] = kind, ["name"] = Param("name"), ["fileName"] = fileName,
                ["fileType"] = Uri.UnescapeDataString(Regex.Replace(Param("filename*") ?? "", "^[^']*'[^']*'", "")), ["bytes"] = parts.Count > 0 ? parts[0].Value.Length : 0, ["savedTo"] = path, ["context"] = context
            });
            Reply(res, 200, "{}");
        }
    }
}

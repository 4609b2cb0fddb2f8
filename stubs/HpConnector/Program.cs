/*
 * Stand-in for the HP JAM connector (JAMc) local service that
 * 002_IXMEBEXEdgeEngine/src/Helpers/HpJamConnectorClient.cs calls at http://localhost:12350/api/,
 * on HttpListener bound to 127.0.0.1 only. All state is kept in memory.
 *   POST /api/settings/isv      body RegistrationRequest (camelCase: registrationKey, isvApiKey, useProxy, proxyHost, ...)
 *                               -> 200 {"ApiKey":"<new key>"} (RegistrationResponse); 400 if the registration key
 *                                  was already used or is missing (the client turns 400 into ArgumentException).
 *   GET  /api/state             -> the connector's HpJamcState (007_IXMEBEXEdgeCommon/src/Models/HpJamcState.cs):
 *                                  {"State":"Running","Registered":true once a registration succeeded,"Version":"..."}.
 * Usage: HpConnector.exe [port=12350]
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace HpConnector
{
    public static class Program
    {
        const string Version = "1.0.0.0";
        static readonly object Lock = new object();
        static readonly HashSet<string> UsedRegistrationKeys = new HashSet<string>();

        public static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 12350;
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            // Also accept Host: localhost (the client's own base address); Mono binds "localhost" to 127.0.0.1 too.
            listener.Prefixes.Add($"http://localhost:{port}/");
            listener.Start();
            Console.WriteLine($"HpConnector listening on http://127.0.0.1:{port}/api/");
            Console.Out.Flush();
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception) { break; }
                System.Threading.ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
            return 0;
        }

        static JToken Get(JObject o, string name) =>
            o.GetValue(name, StringComparison.OrdinalIgnoreCase);

        static void Handle(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            int status = 200;
            string body;
            try
            {
                string path = req.Url.AbsolutePath.TrimEnd('/').ToLowerInvariant();
                string method = req.HttpMethod.ToUpperInvariant();
                string input = "";
                if (req.HasEntityBody)
                    using (var r = new StreamReader(req.InputStream, req.ContentEncoding ?? Encoding.UTF8)) input = r.ReadToEnd();
                Console.WriteLine($"{method} {req.Url.PathAndQuery} {input}");
                Console.Out.Flush();

                lock (Lock)
                {
                    if (path == "/api/settings/isv" && method == "POST")
                    {
                        var reg = JObject.Parse(string.IsNullOrWhiteSpace(input) ? "{}" : input);
                        string key = (string)Get(reg, "registrationKey");
                        if (string.IsNullOrEmpty(key))
                        {
                            status = 400;
                            body = "{\"Message\":\"registrationKey is required\"}";
                        }
                        else if (UsedRegistrationKeys.Contains(key))
                        {
                            status = 400;
                            body = "{\"Message\":\"Registration key already used\"}";
                        }
                        else
                        {
                            UsedRegistrationKeys.Add(key);
                            body = new JObject { ["ApiKey"] = Guid.NewGuid().ToString("N") }.ToString(Formatting.None);
                        }
                    }
                    else if (path == "/api/state" && method == "GET")
                    {
                        body = new JObject
                        {
                            ["State"] = "Running",
                            ["Registered"] = UsedRegistrationKeys.Count > 0,
                            ["Version"] = Version
                        }.ToString(Formatting.None);
                    }
                    else
                    {
                        status = 404;
                        body = "{\"Message\":\"Not found\"}";
                    }
                }
            }
            catch (Exception ex)
            {
                status = 400;
                body = JsonConvert.SerializeObject(new { Message = ex.Message });
            }

            try
            {
                var bytes = Encoding.UTF8.GetBytes(body);
                ctx.Response.StatusCode = status;
                ctx.Response.ContentType = "application/json; charset=utf-8";
                ctx.Response.ContentLength64 = bytes.Length;
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.OutputStream.Close();
            }
            catch (Exception) { }
        }
    }
}

// Update server stand-in: a plain HTTP server on System.Net.HttpListener, bound to 127.0.0.1
// (Host "localhost" accepted too), in place of the update host that AutoUpdateController
// reaches through AutoUpdateUrl (default https://updates.example/ixmebex-pulse/latest.json).
//
//   GET /ixmebex-pulse/latest.json
//        -> update.json from the folder, re-read per request, "{base}" replaced by http://127.0.0.1:PORT
//   GET /<file> or /ixmebex-pulse/<file>
//        -> that file from the folder (the installer(s) update.json names)
//
// Usage: mono UpdateServer.exe [port=18100] [folder=exe folder]
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace UpdateServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 18100;
            if (args.Length > 0 && !int.TryParse(args[0], out port))
            {
                Console.Error.WriteLine("usage: UpdateServer.exe [port] [folder]");
                return 2;
            }
            string folder = args.Length > 1
                ? Path.GetFullPath(args[1])
                : Path.GetDirectoryName(typeof(Program).Assembly.Location);

            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Prefixes.Add($"http://localhost:{port}/");
            listener.Start();
            string baseUrl = $"http://127.0.0.1:{port}";
            Console.WriteLine($"Update server stand-in listening on {baseUrl}/ serving {folder}");
            Console.WriteLine($"AutoUpdateUrl: {baseUrl}/ixmebex-pulse/latest.json");
            Console.Out.Flush();

            var stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
            var loop = new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); }
                    catch { break; }
                    ThreadPool.QueueUserWorkItem(_ => Handle(ctx, folder, baseUrl));
                }
            }) { IsBackground = true };
            loop.Start();
            stop.WaitOne();
            try { listener.Stop(); } catch { }
            return 0;
        }

        private static void Handle(HttpListenerContext ctx, string folder, string baseUrl)
        {
            var req = ctx.Request;
            var resp = ctx.Response;
            int status = 200;
            try
            {
                string path = Uri.UnescapeDataString(req.Url.AbsolutePath).TrimEnd('/');
                if (req.HttpMethod != "GET")
                {
                    status = 405;
                    Send(resp, status, "text/plain", Encoding.UTF8.GetBytes("method not allowed\n"));
                    return;
                }
                if (path == "/ixmebex-pulse/latest.json")
                {
                    string file = Path.Combine(folder, "update.json");
                    if (!File.Exists(file))
                    {
                        status = 404;
                        Send(resp, status, "text/plain", Encoding.UTF8.GetBytes("update.json not found\n"));
                        return;
                    }
                    string json = File.ReadAllText(file).Replace("{base}", baseUrl);
                    Send(resp, status, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(json));
                    return;
                }

                string name = path.StartsWith("/ixmebex-pulse/") ? path.Substring("/ixmebex-pulse/".Length) : path.TrimStart('/');
                if (name.Length == 0 || name.Contains("/") || name.Contains("\\") || name.Contains("..")
                    || !File.Exists(Path.Combine(folder, name)))
                {
                    status = 404;
                    Send(resp, status, "text/plain", Encoding.UTF8.GetBytes("not found\n"));
                    return;
                }
                byte[] bytes = File.ReadAllBytes(Path.Combine(folder, name));
                resp.AddHeader("Content-Disposition", "attachment; filename=\"" + name + "\"");
                Send(resp, status, "application/octet-stream", bytes);
            }
            catch (Exception ex)
            {
                status = 500;
                try { Send(resp, status, "text/plain", Encoding.UTF8.GetBytes(ex.Message + "\n")); } catch { }
            }
            finally
            {
                Console.WriteLine($"{DateTime.Now:HH:mm:ss} {req.HttpMethod} {req.Url.PathAndQuery} -> {status}");
                Console.Out.Flush();
            }
        }

        private static void Send(HttpListenerResponse resp, int status, string contentType, byte[] body)
        {
            resp.StatusCode = status;
            resp.ContentType = contentType;
            resp.ContentLength64 = body.Length;
            resp.OutputStream.Write(body, 0, body.Length);
            resp.OutputStream.Close();
        }
    }
}

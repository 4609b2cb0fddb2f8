/*
 * Stand-in for a workflow print server's print API (what WorkflowApiClient in
 * 002_IXMEBEXEdgeEngine/src/Scanning/Workflow calls), on HttpListener bound to 127.0.0.1 only:
 *   GET  /Services/printapi/v1/localdevices/getlist                 -> {"DMLocalDeviceIds":[..],"SystemId":".."} (GetListResponse)
 *   GET  /Services/printapi/v1/localdevices/getdeviceinfo/?ids=N    -> device N's "Info" object (read as a JSON-path dictionary)
 * The data file is re-read on every request, so a test can edit it (e.g. drop a device) while it runs.
 * Auth: the client sends the key as "Authorization: Bearer KEY" (HttpClientWrapper.SetAuthorization);
 * anything else, or no header, gets 401.
 * Usage: WorkflowServer.exe [port=18090] [dataFile=devices.json beside the exe] [apiKey=test-key]
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace WorkflowServer
{
    public static class Program
    {
        static string _dataFile;
        static string _apiKey;

        public static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18090;
            _dataFile = args.Length > 1 ? Path.GetFullPath(args[1])
                : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.json");
            _apiKey = args.Length > 2 ? args[2] : "test-key";

            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            // Also accept Host: localhost (the client's own base address); Mono binds "localhost" to 127.0.0.1 too.
            listener.Prefixes.Add($"http://localhost:{port}/");
            listener.Start();
            Console.WriteLine($"WorkflowServer listening on http://127.0.0.1:{port}/ data={_dataFile}");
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

        static bool Authorized(HttpListenerRequest req) => req.Headers["Authorization"] == "Bearer " + _apiKey;

        static void Handle(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            int status = 200;
            string body;
            try
            {
                string path = req.Url.AbsolutePath.TrimEnd('/').ToLowerInvariant();
                Console.WriteLine($"{req.HttpMethod} {req.Url.PathAndQuery}");
                if (!Authorized(req))
                {
                    status = 401;
                    body = "{\"Message\":\"Invalid API key\"}";
                }
                else if (req.HttpMethod != "GET")
                {
                    status = 405;
                    body = "{\"Message\":\"Method not allowed\"}";
                }
                else
                {
                    var data = JObject.Parse(File.ReadAllText(_dataFile));
                    var devices = (data["Devices"] as JArray ?? new JArray()).OfType<JObject>().ToList();
                    if (path == "/services/printapi/v1/localdevices/getlist")
                    {
                        var resp = new JObject
                        {
                            ["DMLocalDeviceIds"] = new JArray(devices.Select(d => (int)d["Id"])),
                            ["SystemId"] = data["SystemId"]
                        };
                        body = resp.ToString(Formatting.None);
                    }
                    else if (path == "/services/printapi/v1/localdevices/getdeviceinfo")
                    {
                        string ids = req.QueryString["ids"];
                        var dev = int.TryParse(ids, out int id) ? devices.FirstOrDefault(d => (int)d["Id"] == id) : null;
                        if (dev == null)
                        {
                            status = 404;
                            body = "{\"Message\":\"No such device: " + (ids ?? "") + "\"}";
                        }
                        else
                        {
                            body = (dev["Info"] ?? dev).ToString(Formatting.None);
                        }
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
                status = 500;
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

using System;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Models;

namespace TrayIcon.Tests
{
    // The engine's local web interface as the tray reads it: "/" and "/hostinfo" answered with the models the engine's
    // MainModule builds, written by the engine's own JSON serializer, on 127.0.0.1 and a free port.
    public sealed class FakeEngine : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();

        public FakeEngine()
        {
            Port = FreePort();
            _listener.Prefixes.Add($"http://127.0.0.1:{Port}/");
            _listener.Start();
            Task.Run(Serve);
        }

        public int Port { get; }
        public Uri Uri => new Uri($"http://127.0.0.1:{Port}");
        public Status Status { get; set; }
        public IxmebexHostInfo HostInfo { get; set; }

        public static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        async Task Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = await _listener.GetContextAsync(); }
                catch (Exception) { return; }
                object model = ctx.Request.Url.AbsolutePath == "/hostinfo"
                    ? new { host = HostInfo, network = (object)null, software = (object)null }
                    : (object)Status;
                ctx.Response.ContentType = "application/json";
                new WebHostController.CustomJsonSerializer().Serialize("application/json", model, ctx.Response.OutputStream);
                ctx.Response.Close();
            }
        }

        public void Dispose() => _listener.Close();
    }
}

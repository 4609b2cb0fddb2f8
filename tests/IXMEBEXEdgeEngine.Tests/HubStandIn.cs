using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>Runs stubs/HubServer on a free local port and collects the lines it logs.</summary>
    public sealed class HubStandIn : IDisposable
    {
        private readonly Process _process;
        private readonly BlockingCollection<string> _lines = new BlockingCollection<string>();

        public HubStandIn()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            UploadDir = Path.Combine(Path.GetTempPath(), "hub-uploads-" + Guid.NewGuid().ToString("N"));
            var exe = Path.Combine(Path.GetDirectoryName(typeof(HubStandIn).Assembly.Location), "..", "..", "..", "..", "stubs", "HubServer", "bin", "Debug", "HubServer.exe");
            _process = Process.Start(new ProcessStartInfo("mono", $"\"{Path.GetFullPath(exe)}\" {Port} \"{UploadDir}\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
            });
            _process.OutputDataReceived += (s, e) => { if (e.Data != null) _lines.Add(e.Data); };
            _process.ErrorDataReceived += (s, e) => { if (e.Data != null) _lines.Add(e.Data); };
            _process.BeginOutputReadLine();
            _process.BeginErrorReadLine();
            WaitFor(line => line.Contains("istening"), TimeSpan.FromSeconds(20));
        }

        public int Port { get; }
        public string UploadDir { get; }
        public string Url => $"http://127.0.0.1:{Port}/";

        /// <summary>Sends a server-to-client call: "METHOD [json args]".</summary>
        public void Send(string line) => _process.StandardInput.WriteLine(line);

        public string WaitFor(Func<string, bool> match, TimeSpan timeout)
        {
            var until = DateTime.UtcNow + timeout;
            while (DateTime.UtcNow < until)
                if (_lines.TryTake(out var line, 200) && match(line))
                    return line;
            throw new TimeoutException("The hub stand-in logged no matching line");
        }

        public void Dispose()
        {
            try { _process.Kill(); } catch (InvalidOperationException) { }
            _process.Dispose();
        }
    }
}

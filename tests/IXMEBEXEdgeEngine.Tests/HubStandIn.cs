using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>A stand-in under stubs/ run as a process of its own, and the lines it writes; also the tests' free port and wait loop.</summary>
    public class StandIn : IDisposable
    {
        private readonly ConcurrentQueue<string> _lines = new ConcurrentQueue<string>();
        private readonly Process _process;

        /// <summary>Starts <paramref name="stub"/> and waits until it writes a line holding <paramref name="ready"/>.</summary>
        public StandIn(string stub, string args, string ready)
        {
            _process = Start(stub, args, _lines.Enqueue);
            if (ready != null)
                WaitFor(line => line.Contains(ready), TimeSpan.FromSeconds(20));
        }

        public static string Stubs
        {
            get
            {
                var dir = new DirectoryInfo(Path.GetDirectoryName(typeof(StandIn).Assembly.Location));
                while (!Directory.Exists(Path.Combine(dir.FullName, "stubs"))) dir = dir.Parent;
                return Path.Combine(dir.FullName, "stubs");
            }
        }

        /// <summary>Runs stubs/<paramref name="stub"/> (an .exe under mono, else under sh), handing each line it writes to <paramref name="output"/>.</summary>
        public static Process Start(string stub, string args, Action<string> output)
        {
            var process = Process.Start(new ProcessStartInfo(stub.EndsWith(".exe") ? "mono" : "sh", $"\"{Path.Combine(Stubs, stub)}\" {args}")
            {
                UseShellExecute = false, RedirectStandardInput = output != null, RedirectStandardOutput = output != null, RedirectStandardError = output != null
            });
            if (output == null)
                return process;
            process.OutputDataReceived += (s, e) => { if (e.Data != null) output(e.Data); };
            process.ErrorDataReceived += (s, e) => { if (e.Data != null) output(e.Data); };
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            return process;
        }

        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try { return ((IPEndPoint)listener.LocalEndpoint).Port; }
            finally { listener.Stop(); }
        }

        /// <summary>Checks <paramref name="condition"/> every 100 ms until it holds; a TimeoutException once <paramref name="timeout"/> has passed.</summary>
        public static void Until(Func<bool> condition, TimeSpan timeout, string what)
        {
            for (var until = DateTime.UtcNow + timeout; !condition(); Thread.Sleep(100))
                if (DateTime.UtcNow > until)
                    throw new TimeoutException("Waited in vain for " + what);
        }

        /// <summary>Sends a line to the stand-in's standard input; the lines written before it are dropped, so WaitFor sees only what follows.</summary>
        public void Send(string line)
        {
            while (_lines.TryDequeue(out _)) { }
            _process.StandardInput.WriteLine(line);
        }

        /// <summary>Takes the lines written so far until one matches.</summary>
        public string WaitFor(Func<string, bool> match, TimeSpan timeout)
        {
            string found = null;
            Until(() =>
            {
                while (found == null && _lines.TryDequeue(out var line))
                    if (match(line))
                        found = line;
                return found != null;
            }, timeout, "a matching line from the stand-in");
            return found;
        }

        public void Dispose()
        {
            try { _process.Kill(); _process.WaitForExit(); } catch (InvalidOperationException) { }
            _process.Dispose();
        }
    }

    /// <summary>Runs stubs/HubServer on a free local port; Send takes a server-to-client call: "METHOD [json args]".</summary>
    public sealed class HubStandIn : StandIn
    {
        public HubStandIn() : this(FreePort(), Path.Combine(Path.GetTempPath(), "hub-uploads-" + Guid.NewGuid().ToString("N"))) { }

        private HubStandIn(int port, string uploadDir) : base("HubServer/bin/Debug/HubServer.exe", $"{port} \"{uploadDir}\" {SharedKey}", "istening")
        {
            Port = port;
            UploadDir = uploadDir;
        }

        /// <summary>The shared key the tests' engines start with: the stand-in takes it as issued before.</summary>
        public const string SharedKey = "07a27bbc8d6b7b1b88abdaea5039a32ebbf2916c";

        public int Port { get; }
        public string UploadDir { get; }
        public string Url => $"http://127.0.0.1:{Port}/";
    }
}

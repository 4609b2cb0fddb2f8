using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace IXMEBEX.Tests
{
    /// <summary>
    /// stubs/initsystem first on PATH (in this process, so the platform's systemctl calls reach it), its state in a folder of
    /// the test's own. The systemd platform writes its unit to the fixed /etc/systemd/system/dcapulse.service (the tests run as root);
    /// it is removed again on Dispose.
    /// </summary>
    public sealed class InitSystemStandIn : IDisposable
    {
        public const string UnitFile = "/etc/systemd/system/dcapulse.service";

        private readonly string _path = Environment.GetEnvironmentVariable("PATH");
        private readonly bool _createdUnitDir;

        public InitSystemStandIn()
        {
            State = Path.Combine(Path.GetTempPath(), "initsystem-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("INITSYSTEM_STATE", State);
            Environment.SetEnvironmentVariable("PATH", Path.Combine(UpdateServerStandIn.Stubs, "initsystem") + ":" + _path);
            _createdUnitDir = !Directory.Exists(Path.GetDirectoryName(UnitFile));
            Directory.CreateDirectory(Path.GetDirectoryName(UnitFile));
        }

        public string State { get; }
        public string ServiceLog => Path.Combine(State, "dcapulse.log");
        public string Pid => File.Exists(Path.Combine(State, "dcapulse.pid")) ? File.ReadAllText(Path.Combine(State, "dcapulse.pid")).Trim() : null;

        /// <summary>A unit whose command keeps running: the engine's own `run` stops at the environment check.</summary>
        public void WriteLongRunningUnit() => File.WriteAllText(UnitFile, "[Service]\nExecStart=/bin/sleep 300\n");

        public static void WaitUntil(Func<bool> condition)
        {
            for (var i = 0; i < 100 && !condition(); i++)
                Thread.Sleep(100);
            Xunit.Assert.True(condition());
        }

        public void Dispose()
        {
            Process.Start("systemctl", "stop dcapulse")?.WaitForExit(15000);
            File.Delete(UnitFile);
            if (_createdUnitDir)
                Directory.Delete(Path.GetDirectoryName(UnitFile));
            Environment.SetEnvironmentVariable("PATH", _path);
            Environment.SetEnvironmentVariable("INITSYSTEM_STATE", null);
        }
    }

    /// <summary>Runs stubs/UpdateServer (its update.json and installer.sh) on a free port of 127.0.0.1.</summary>
    public sealed class UpdateServerStandIn : IDisposable
    {
        public static readonly string Stubs = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(UpdateServerStandIn).Assembly.Location), "..", "..", "..", "..", "stubs"));

        private readonly Process _process;

        public UpdateServerStandIn()
        {
            Port = FreePort();
            var exe = Path.Combine(Stubs, "UpdateServer", "bin", "Debug", "UpdateServer.exe");
            _process = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\" {Port}") { UseShellExecute = false, RedirectStandardOutput = true });
            var listening = new ManualResetEventSlim();
            _process.OutputDataReceived += (s, e) => listening.Set(); // "... listening on ...", then one line per request
            _process.BeginOutputReadLine();
            listening.Wait(TimeSpan.FromSeconds(20));
        }

        public int Port { get; }
        public string UpdateUrl => $"http://127.0.0.1:{Port}/ixmebex-pulse/latest.json";
        public string InstallerUrl => $"http://127.0.0.1:{Port}/ixmebex-pulse/installer.sh";

        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            try { _process.Kill(); } catch (InvalidOperationException) { }
            _process.Dispose();
        }
    }
}

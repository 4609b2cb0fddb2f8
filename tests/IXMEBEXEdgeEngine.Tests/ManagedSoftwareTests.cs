using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using NLog;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>
    /// An engine started on the Windows platform lists the registry's uninstall entries to the hub stand-in through its own
    /// LocalEnvironmentController and runs one's uninstall command. The platform's two WMI reads (the EdgeId's machine UUID and
    /// the OS caption and memory of the environment info), which Mono lacks, are given by the test.
    /// Mono keeps the registry's LocalMachine in files under MONO_REGISTRY_PATH (read once per process), here a folder of the test's own.
    /// </summary>
    public class ManagedSoftwareTests : IDisposable
    {
        private static readonly string RegistryFolder = Path.Combine(Path.GetTempPath(), "ixmebex-registry-" + Guid.NewGuid().ToString("N"));
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ixmebex-uninstall-" + Guid.NewGuid().ToString("N"))).FullName;

        public ManagedSoftwareTests()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", RegistryFolder);
        }

        public void Dispose()
        {
            foreach (var entry in new[] { "{6F1B2C3D-4E5F-4A6B-8C7D-9E0F1A2B3C4D}", "PrinterTool", "KB123456" }) // the uninstall entries the test made
                Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" + entry, false);
            Directory.Delete(RegistryFolder, true);
            Directory.Delete(_dir, true);
        }

        /// <summary>The arguments of the next call of <paramref name="method"/> whose text holds <paramref name="text"/>.</summary>
        private static JToken Args(HubStandIn hub, string method, string text) =>
            JObject.Parse(hub.WaitFor(line => line.Contains($"\"method\":\"{method}\"") && line.Contains(text), TimeSpan.FromSeconds(60)))["args"];

        /// <summary>The Windows platform, but for its WMI reads, which Mono lacks: here they give a fixed machine UUID, OS caption and memory.</summary>
        private class WindowsPlatformWithoutWmi : WindowsHostPlatform
        {
            public WindowsPlatformWithoutWmi() : base(LogManager.GetLogger("HostPlatform")) { }

            public override string GenerateEdgeId(string seed) => (seed + "-11111111-2222-3333-4444-555555555555").ToSHA256();

            public override IxmebexHostInfo.EnvironmentInfo GetEnvironmentInfo() =>
                new IxmebexHostInfo.EnvironmentInfo { OS = "Microsoft Windows 10 Pro", Hostname = Environment.MachineName, RAM = BytesToMegabyteString(17179869184) };
        }

        [Fact]
        public async Task HubHearsTheUninstallEntriesAndUninstallsOneByName()
        {
            var script = Path.Combine(_dir, "uninstall.sh");
            File.WriteAllText(script, $"echo \"$@\" > \"{_dir}/uninstalled\"\n");
            using (var uninstall = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"))
            {
                using (var entry = uninstall.CreateSubKey("{6F1B2C3D-4E5F-4A6B-8C7D-9E0F1A2B3C4D}"))
                {
                    entry.SetValue("DisplayName", "PRIVILIX Onsite Java");
                    entry.SetValue("DisplayVersion", "2.1");
                    entry.SetValue("UninstallString", $"\"/bin/sh\" \"{script}\" /quiet");
                }
                using (var entry = uninstall.CreateSubKey("PrinterTool"))
                {
                    entry.SetValue("DisplayName", "Printer Tool");
                    entry.SetValue("UninstallString", "/bin/false");
                }
                uninstall.CreateSubKey("KB123456").Dispose(); // no display name: not listed
            }

            using (var hub = new HubStandIn())
            {
                var engine = await RunningEngine.StartEngine(hub, RunningEngine.NewConfigFile(
                    "Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\n"), new TaskCompletionSource<ExitCode>(), new WindowsPlatformWithoutWmi());
                try
                {
                    var listed = Args(hub, "InstalledManagedSoftwareUpdated", "Onsite Java")[0].Select(x => $"{x["Name"]}|{x["Version"]}|{x["Type"]}|{x["UninstallString"]}");
                    Assert.Equal(new[] { $"PRIVILIX Onsite Java|2.1|Onsite Java|\"/bin/sh\" \"{script}\" /quiet" }, listed); // Printer Tool is no managed software

                    hub.Send("UninstallManagedSoftware [{\"Software\":\"PRIVILIX Onsite Java\",\"Version\":\"2.1\",\"Context\":\"c1\"}]");
                    var result = Args(hub, "RequestedUninstallResult", "")[0];
                    Assert.Equal((int)UninstallRequestResultCode.Success, (int)result["RequestResult"]);
                    Assert.Equal(0, (int)result["ProcessResult"]["ProcessExitCode"]);
                    Assert.Equal("/quiet\n", File.ReadAllText(Path.Combine(_dir, "uninstalled")));

                    hub.Send("UninstallManagedSoftware [{\"Software\":\"Unknown Tool\",\"Context\":\"c2\"}]");
                    result = Args(hub, "RequestedUninstallResult", "")[0];
                    Assert.Equal((int)UninstallRequestResultCode.Failed, (int)result["RequestResult"]);
                    Assert.Equal("Unknown Tool  is not installed managed software on Windows", (string)result["RequestResultMessage"]);
                }
                finally
                {
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }
    }
}

using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>
    /// A LocalEnvironmentController on the Windows platform, joined to a running engine's bus (and so to its hub connection) as
    /// EdgeEngine joins its own, lists the registry's uninstall entries to the hub stand-in and runs one's uninstall command.
    /// (The engine itself cannot start on the Windows platform here: its EdgeId comes from WMI, which Mono lacks.)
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
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE");
            Directory.Delete(RegistryFolder, true);
            Directory.Delete(_dir, true);
        }

        /// <summary>The arguments of the next call of <paramref name="method"/> whose text holds <paramref name="text"/>.</summary>
        private static JToken Args(HubStandIn hub, string method, string text) =>
            JObject.Parse(hub.WaitFor(line => line.Contains($"\"method\":\"{method}\"") && line.Contains(text), TimeSpan.FromSeconds(60)))["args"];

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
                    "Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\n"), new TaskCompletionSource<ExitCode>());
                var exiting = new ApplicationExitingToken();
                try
                {
                    // once the engine's own controller has sent its list, the connection is published and the new controller sends its list only from Start
                    Args(hub, "InstalledManagedSoftwareUpdated", "");
                    await new LocalEnvironmentController(exiting, engine.Bus, HostPlatformFactory.GetHostPlatform(HostPlatformFactory.HostPlatformType.Windows), new GlobalStatus()).Start();

                    var listed = Args(hub, "InstalledManagedSoftwareUpdated", "Onsite Java")[0].Select(x => $"{x["Name"]}|{x["Version"]}|{x["Type"]}|{x["UninstallString"]}");
                    Assert.Equal(new[] { $"PRIVILIX Onsite Java|2.1|Onsite Java|\"/bin/sh\" \"{script}\" /quiet" }, listed); // Printer Tool is no managed software

                    hub.Send("UninstallManagedSoftware [{\"Software\":\"PRIVILIX Onsite Java\",\"Version\":\"2.1\",\"Context\":\"c1\"}]");
                    var result = Args(hub, "RequestedUninstallResult", "ProcessExitCode")[0]; // the engine's own controller answers too, with no process run
                    Assert.Equal((int)UninstallRequestResultCode.Success, (int)result["RequestResult"]);
                    Assert.Equal(0, (int)result["ProcessResult"]["ProcessExitCode"]);
                    Assert.Equal("/quiet\n", File.ReadAllText(Path.Combine(_dir, "uninstalled")));

                    hub.Send("UninstallManagedSoftware [{\"Software\":\"Unknown Tool\",\"Context\":\"c2\"}]");
                    result = Args(hub, "RequestedUninstallResult", "on Windows")[0];
                    Assert.Equal((int)UninstallRequestResultCode.Failed, (int)result["RequestResult"]);
                    Assert.Equal("Unknown Tool  is not installed managed software on Windows", (string)result["RequestResultMessage"]);
                }
                finally
                {
                    exiting.Signal();
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }
    }
}

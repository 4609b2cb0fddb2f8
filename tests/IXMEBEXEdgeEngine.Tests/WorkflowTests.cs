using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning.Workflow;
using IXMEBEXEdgeEngine.Tests;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>Runs stubs/WorkflowServer on a free local port with API key "test-key" and its own copy of devices.json.</summary>
    public sealed class WorkflowStandIn : IDisposable
    {
        private readonly StandIn _process;

        public WorkflowStandIn()
        {
            Port = StandIn.FreePort();
            DataFile = Path.Combine(Path.GetTempPath(), "workflow-" + Guid.NewGuid().ToString("N") + ".json");
            File.Copy(Path.Combine(StandIn.Stubs, "WorkflowServer", "devices.json"), DataFile);
            _process = new StandIn("WorkflowServer/bin/Debug/WorkflowServer.exe", $"{Port} \"{DataFile}\" test-key", "listening");
        }

        public int Port { get; }
        public string DataFile { get; }
        public string Url => $"http://127.0.0.1:{Port}/";

        public void Dispose() => _process.Dispose();
    }

    public class WorkflowTests
    {
        [Fact]
        public async Task WorkflowScanReadsTheDeviceInfoKeyedByJsonPaths()
        {
            using (var server = new WorkflowStandIn())
            {
                var client = new WorkflowApiClient(new Uri(server.Url), "test-key");
                var list = await client.GetLocalDeviceListAsync();
                Assert.Equal("WF-STUB-0001", list.SystemId);
                Assert.Equal(new[] { 101, 102 }, list.DMLocalDeviceIds);

                var device = new WorkflowDevice(client, list.SystemId, 101);
                var data = (await new WorkflowScanFactory().TryParse("workflow").Execute(device, default)).ToDictionary(x => x.Id, x => x.Data);
                Assert.Equal("Stub Printer A", data[WorkflowDevice.DeviceNameJsonPath]);
                Assert.Equal(12345L, data["$.LocalDeviceInfoList[0].Counters.TotalPages"]);
                Assert.Equal("Black Toner", data["$.LocalDeviceInfoList[0].Supplies[0].Name"]);
                Assert.DoesNotContain(data.Keys, key => key.EndsWith("Counters") || key.EndsWith("Supplies[0]"));
                Assert.Equal($"127.0.0.1.{server.Port}.101", device.Key);
            }
        }

        private static JObject WaitFor(HubStandIn hub, string method, string text) =>
            JObject.Parse(hub.WaitFor(line => line.Contains($"\"method\":\"{method}\"") && line.Contains(text), TimeSpan.FromSeconds(60)));

        [Fact]
        public async Task EngineListsScansAndDropsTheWorkflowServersDevices()
        {
            using (var server = new WorkflowStandIn())
            using (var hub = new HubStandIn())
            {
                var exited = new TaskCompletionSource<ExitCode>();
                var configFile = RunningEngine.NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\n");
                var engine = await RunningEngine.StartEngine(hub, configFile, exited);
                try
                {
                    var key = $"127.0.0.1.{server.Port}.";
                    hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
                    hub.Send($"UpdateConfig [{{\"WorkflowEndpoints\":{{\"Hosts\":[{{\"Url\":\"{server.Url}\",\"ApiKey\":\"test-key\"}}],\"Interval\":\"00:05:00\"}},\"MeterInterval\":\"00:00:02\"}}]");
                    WaitFor(hub, "FoundDevice", key + "101");
                    WaitFor(hub, "FoundDevice", key + "102");

                    hub.Send($"DeviceScanInstructions [{{\"Key\":\"{key}101\",\"ServerDeviceId\":\"w1\",\"Scan\":[{{\"Id\":\"workflow\",\"Interval\":\"Standard\"}}]}}]");
                    var values = WaitFor(hub, "DataValueScanned", "\"w1\"")["args"][0]["DataValues"][0]["Values"];
                    Assert.Equal("Stub Printer A", (string)values.First(v => (string)v["Id"] == WorkflowDevice.DeviceNameJsonPath)["Data"]);

                    var data = JObject.Parse(File.ReadAllText(server.DataFile));
                    ((JArray)data["Devices"]).Last.Remove();
                    File.WriteAllText(server.DataFile, data.ToString());
                    hub.Send($"UpdateConfig [{{\"WorkflowEndpoints\":{{\"Hosts\":[{{\"Url\":\"{server.Url}\",\"ApiKey\":\"test-key\"}}],\"Interval\":\"00:04:00\"}}}}]");
                    WaitFor(hub, "DeviceRemoved", key + "102");

                    hub.Send($"UpdateConfig [{{\"WorkflowEndpoints\":{{\"Hosts\":[{{\"Url\":\"{server.Url}\",\"ApiKey\":\"wrong-key\"}}],\"Interval\":\"00:04:00\"}}}}]");
                    WaitFor(hub, "DeviceRemoved", key + "101");
                    RunningEngine.WaitForLog(configFile, "401 (Unauthorized)", TimeSpan.FromSeconds(30));

                    server.Dispose();
                    hub.Send($"UpdateConfig [{{\"WorkflowEndpoints\":{{\"Hosts\":[{{\"Url\":\"{server.Url}\",\"ApiKey\":\"test-key\"}}],\"Interval\":\"00:04:00\"}}}}]");
                    RunningEngine.WaitForLog(configFile, "Workflow: Failed during discovery: Connection refused", TimeSpan.FromSeconds(30));
                    Assert.False(exited.Task.IsCompleted);
                }
                finally
                {
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }
    }
}

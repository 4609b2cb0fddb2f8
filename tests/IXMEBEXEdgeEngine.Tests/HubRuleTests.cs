using System;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>The rules the hub connection rests on.</summary>
    public class HubRuleTests
    {
        [Fact]
        public void HubUrlsGetTheHubPathAndHttpsFirst()
        {
            Assert.Equal(new[] { "https://hub.example.test/dcahub" }, IxmebexHubConnectionController.GenerateConnectionUrl("hub.example.test", false));
            Assert.Equal(new[] { "https://hub.example.test/dcahub", "http://hub.example.test/dcahub" }, IxmebexHubConnectionController.GenerateConnectionUrl("hub.example.test/", true));
            Assert.Equal(new[] { "http://127.0.0.1:18080/dcahub" }, IxmebexHubConnectionController.GenerateConnectionUrl("http://127.0.0.1:18080/dcahub/", false));
        }

        [Fact]
        public async Task PlainHttpHubIsRefusedUnlessAllowed()
        {
            using (var hub = new HubStandIn())
            {
                var configFile = RunningEngine.NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\n");
                var exited = new TaskCompletionSource<ExitCode>();
                var engine = await RunningEngine.StartEngine(configFile, new IxmebexConfig { ForceServer = hub.Url, LocalWebPort = "off" }, exited);
                RunningEngine.WaitForLog(configFile, "Connections must be made over SSL.", TimeSpan.FromSeconds(30));
                engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                await exited.Task;
                Assert.Throws<TimeoutException>(() => hub.WaitFor(line => line.Contains("negotiate"), TimeSpan.FromSeconds(1)));
            }
        }
    }
}

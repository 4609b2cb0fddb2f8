using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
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
                var options = new IxmebexConfig { ForceServer = hub.Url, LocalWebPort = "off" };
                var engine = await EdgeEngine.StartAsync(HostPlatformFactory.GetHostPlatform(), configFile, options);
                var exited = new TaskCompletionSource<ExitCode>();
                engine.EnvironmentExitAction = code => exited.TrySetResult(code);
                await RunningEngine.WaitForLog("Connections must be made over SSL.", TimeSpan.FromSeconds(30));
                engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                await exited.Task;
                Assert.Throws<TimeoutException>(() => hub.WaitFor(line => line.Contains("negotiate"), TimeSpan.FromSeconds(1)));
            }
        }

        [Fact]
        public void ReconnectDelaysGrowToTheLastIntervalAndReset()
        {
            var intervals = new ReconnectIntervals(new[] { new ReconnectInterval(1, 2), new ReconnectInterval(10, 20) });
            Assert.InRange(intervals.Next(DisconnectReasonCode.ConnectionError).TotalSeconds, 1, 2);
            Assert.InRange(intervals.Next(DisconnectReasonCode.ConnectionError).TotalSeconds, 10, 20);
            Assert.InRange(intervals.Next(DisconnectReasonCode.ConnectionError).TotalSeconds, 10, 20);
            intervals.Reset();
            Assert.InRange(intervals.Next(null).TotalSeconds, 1, 2);
        }

        [Fact]
        public async Task SendQueuePausesAtZeroAndSendsByPriorityWhenResumed()
        {
            var sent = new ConcurrentQueue<int>();
            var runner = new ConcurrentTaskRunner<int>(0, (item, token) => { sent.Enqueue(item); return Task.FromResult(true); },
                new PrioritizedQueue<int>(item => item), CancellationToken.None);
            runner.Add(1);
            runner.Add(5);
            runner.Add(3);
            await Task.Delay(200);
            Assert.Empty(sent);
            Assert.Equal(3, runner.Queued);

            runner.MaxConcurrent = 1;
            var until = DateTime.UtcNow.AddSeconds(10);
            while (sent.Count < 3 && DateTime.UtcNow < until)
                await Task.Delay(50);
            Assert.Equal(new[] { 5, 3, 1 }, sent.ToArray());
        }
    }
}

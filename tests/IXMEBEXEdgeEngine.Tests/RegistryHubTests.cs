using System;
using System.IO;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    // Without a forced server the engine learns the hub's activation URL from the registry stand-in and activates at the hub stand-in.
    public class RegistryHubTests
    {
        [Fact]
        public async Task EngineActivatesAtTheHubTheRegistryNames()
        {
            var configFile = RunningEngine.NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\n");
            var registryPort = StandIn.FreePort();
            using (var hub = new HubStandIn())
            using (RegistryTests.StartRegistry(Path.GetDirectoryName(configFile), registryPort, $"activate={hub.Url}", $"hub={hub.Url}"))
            {
                var exited = new TaskCompletionSource<ExitCode>();
                var options = new IxmebexConfig { RegistrationServer = $"127.0.0.1:{registryPort}", AllowUnsecureHubConnections = true, LocalWebPort = "off" };
                var engine = await RunningEngine.StartEngine(configFile, options, exited);
                try
                {
                    hub.WaitFor(line => line.Contains("new SharedKey issued"), TimeSpan.FromSeconds(60));
                }
                finally
                {
                    engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
                }
            }
        }
    }
}

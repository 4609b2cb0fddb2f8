using System.Net;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>WebHostController's LocalWebPort values: "auto" picks a free port and reports it, "off" starts no web interface.</summary>
    public class WebHostPortTests
    {
        private static async Task<GlobalStatus> StartWebHost(string localWebPort)
        {
            var platform = HostPlatformFactory.GetHostPlatform();
            var file = await IxmebexConfigFile.LoadOrCreate(LogManager.GetLogger("Test"), platform, RunningEngine.NewConfigFile(""));
            var config = new EffectiveIxmebexConfig(new IxmebexConfig { LocalWebPort = localWebPort }, file, DefaultIxmebexConfig.Default);
            var status = new GlobalStatus();
            await new WebHostController(new ApplicationExitingToken(), config, file, platform, LocalEnvironmentController.GetHostInfo(platform), new DeviceRepository(),
                new AsyncSnmp(config), status, new MessageBus(), () => new ScanStatistics()).Start();
            return status;
        }

        [Fact]
        public async Task AutoServesOnTheFreePortItReports()
        {
            var status = await StartWebHost("auto");
            Assert.NotNull(status.WebUiPort);
            using (var client = new WebClient())
            {
                client.Headers["Accept"] = "application/json";
                Assert.Contains($"\"WebUiPort\": {status.WebUiPort}", client.DownloadString($"http://localhost:{status.WebUiPort}/"));
            }
        }

        [Fact]
        public async Task OffStartsNoWebInterface()
        {
            Assert.Null((await StartWebHost("off")).WebUiPort);
        }
    }
}

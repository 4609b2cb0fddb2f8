using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>The config file's values read while the same file is modified, as controllers read it during activation.</summary>
    public class ConfigRaceTests
    {
        [Fact]
        public async Task ValuesStayReadableWhileTheFileIsModified()
        {
            var configFile = RunningEngine.NewConfigFile("Pin: 9d2b7c1e-6a4f-4e1b-8c3d-5e7f9a1b2c3d\n");
            using (var file = await IxmebexConfigFile.LoadOrCreate(LogManager.GetLogger("Test"), HostPlatformFactory.GetHostPlatform(), configFile))
            {
                var done = 0;
                var reader = Task.Run(() => { while (Volatile.Read(ref done) == 0) Assert.Equal("9d2b7c1e-6a4f-4e1b-8c3d-5e7f9a1b2c3d", file.Pin); });
                for (var i = 0; i < 1000 && !reader.IsCompleted; i++)
                    await file.Modify(c => c.SharedKey = i % 2 == 0 ? HubStandIn.SharedKey : null);
                Volatile.Write(ref done, 1);
                await reader;
            }
            Directory.Delete(Path.GetDirectoryName(configFile), true);
        }
    }
}

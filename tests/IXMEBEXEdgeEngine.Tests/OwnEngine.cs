using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.PlatformSpecific;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>
    /// An engine started against a hub stand-in as `run --force-server … --allow-unsecure-hub-connections --local-web-port off`
    /// does, with a config file and a log folder of its own and a RegistrationServer on a free local port where nothing answers.
    /// </summary>
    public static class OwnEngine
    {
        public static async Task<EdgeEngine> Start(HubStandIn hub, IHostPlatform platform, string configBody)
        {
            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ixmebex-" + Guid.NewGuid().ToString("N"))).FullName;
            string registration;
            using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
                registration = probe.Client.LocalEndPoint.ToString();
            var configFile = Path.Combine(folder, "ixmebex.config");
            File.WriteAllText(configFile, configBody + $"RegistrationServer: {registration}\nLogPath: \"{folder}\"\n");
            var options = new IxmebexConfig { ForceServer = hub.Url, AllowUnsecureHubConnections = true, LocalWebPort = "off", RegistrationServer = registration };
            var engine = await EdgeEngine.StartAsync(platform, configFile, options);
            engine.EnvironmentExitAction = code => { };
            return engine;
        }
    }
}

using System;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEXEdgeEngine.Tests
{
    /// <summary>An engine started as `run --local-web-port PORT` on a free port, next to a hub stand-in.</summary>
    public sealed class WebEngine : IDisposable
    {
        public WebEngine()
        {
            Hub = new HubStandIn();
            Port = StandIn.FreePort();
            ConfigFile = RunningEngine.NewConfigFile("Pin: 5f0c8a52-3c55-4a8e-9d3c-2f1e6b7a9c01\nSharedKey: " + HubStandIn.SharedKey + "\n");
            var options = new IxmebexConfig { ForceServer = Hub.Url, AllowUnsecureHubConnections = true, LocalWebPort = Port.ToString() };
            Engine = RunningEngine.StartEngine(ConfigFile, options, new TaskCompletionSource<ExitCode>()).Result;
            Hub.WaitFor(line => line.Contains("validKey=True"), TimeSpan.FromSeconds(60));
        }

        public HubStandIn Hub { get; }
        public EdgeEngine Engine { get; }
        public int Port { get; }
        public string ConfigFile { get; }

        /// <summary>GETs a path as the tray program (JSON) or a browser (HTML) asks for it.</summary>
        public async Task<(HttpStatusCode status, string type, string body)> Get(string path, bool json)
        {
            using (var client = new HttpClient())
            {
                var request = new HttpRequestMessage(HttpMethod.Get, $"http://127.0.0.1:{Port}{path}");
                request.Headers.TryAddWithoutValidation("Accept", json ? "application/json" : "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8");
                var response = await client.SendAsync(request);
                return (response.StatusCode, response.Content.Headers.ContentType?.MediaType, await response.Content.ReadAsStringAsync());
            }
        }

        public void Dispose()
        {
            Engine.EndProcess(new EngineShutdown("test over", ExitCode.Success, TimeSpan.FromSeconds(5)));
            Hub.Dispose();
        }
    }
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Exceptions;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using IXMEBEX.Edge.Engine.RegistryActions;
using RegistryDns;
using Xunit;

namespace IXMEBEXEdgeEngine.Tests
{
    // RegistryController and IxmebexDnsProtocol against the DNS registry stand-in on a free local port.
    public class RegistryTests : IDisposable
    {
        internal const string Edge = "0123456789abcdef0123456789abcdef";
        readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "registry-" + Guid.NewGuid().ToString("N"))).FullName;
        readonly int _port = FreeUdpPort();
        readonly MessageBus _bus = new MessageBus();
        readonly ApplicationExitingToken _exiting = new ApplicationExitingToken();
        RegistryDnsServer _registry;

        internal static int FreeUdpPort()
        {
            using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
                return ((IPEndPoint)probe.Client.LocalEndPoint).Port;
        }

        internal static async Task Until(Func<bool> condition)
        {
            for (var i = 0; i < 200 && !condition(); i++)
                await Task.Delay(50);
            Assert.True(condition());
        }

        internal static RegistryDnsServer StartRegistry(string dir, int port, params string[] lines)
        {
            var file = Path.Combine(dir, "registry.txt");
            File.WriteAllLines(file, lines);
            var registry = new RegistryDnsServer(port, file);
            registry.Start();
            return registry;
        }

        RegistryController Controller(IxmebexConfig config)
        {
            config.RegistrationServer = $"127.0.0.1:{_port}";
            config.DnsTimeout = 300;
            return new RegistryController(_exiting, _bus, config, new IxmebexDnsProtocol(config, _bus), new GlobalStatus(), new LocalDnsClient(config));
        }

        public void Dispose()
        {
            _exiting.Signal();
            _registry?.Dispose();
            Directory.Delete(_dir, true);
        }

        [Fact]
        public void RegistryAnswerParsesIntoResponse()
        {
            var response = IxmebexDnsProtocol.Parse(new[] { "ack=1", "hub=https://a/", "HUB = https://b/", "activate=https://c/", "action=7:Restart",
                "action=x:Restart", "error=12:Unknown edge", "update=https://u/", "pin=1234", "other=1", "no value" });

            Assert.True(response.Ack);
            Assert.Equal(new[] { "https://a/", "https://b/" }, response.HubUrls);
            Assert.Equal(new[] { "https://c/" }, response.ActivateUrls);
            Assert.Equal("Restart", response.Actions.Single(x => x.Key == 7).Value);
            Assert.Equal("Unknown edge", response.Errors.Single(x => x.Key == 12).Value);
            Assert.Equal("https://u/", response.UpdateUrl);
            Assert.Equal("1234", response.Pin);
            Assert.False(IxmebexDnsProtocol.Parse(new[] { "ack=0" }).Ack);
        }

        [Fact]
        public async Task RegistryControllerPublishesUrlsAndActions()
        {
            _registry = StartRegistry(_dir, _port, "hub=http://127.0.0.1:18080/", "activate=http://127.0.0.1:18081/",
                "otheredge action=3:Restart", "action=9:FactoryReset");
            var responses = new List<IxmebexRegistryResponse>();
            var actions = new List<ExpectedAction>();
            _bus.Subscribe<IxmebexRegistryResponse>(responses.Add);
            _bus.Subscribe<ExpectedAction>(actions.Add);
            var config = new IxmebexConfig { EdgeId = Edge, Pin = "1234" };
            var controller = Controller(config);
            await controller.PublishDnsServers(null);

            Assert.Equal(TimeSpan.FromMinutes(30), await controller.RegistryRunOnce());
            Assert.Equal(new[] { "http://127.0.0.1:18081/" }, responses[0].ActivateUrls);
            Assert.Equal(new[] { "http://127.0.0.1:18080/" }, responses[0].HubUrls);
            var action = Assert.Single(actions);
            Assert.Equal(9, action.ID);
            Assert.Equal(ExpectedActionType.FactoryReset, action.Type);
            Assert.Equal(ExpectedActionStatus.Pending, action.Status);

            // Once activated the PIN is not sent, so only hub URLs come; an action already queued is not queued again.
            config.SharedKey = "key";
            await controller.RegistryRunOnce();
            Assert.Empty(responses[1].ActivateUrls);
            Assert.Single(actions);
        }

        [Fact]
        public async Task SilentRegistryIsRetriedSoonerThanTheInterval()
        {
            var controller = Controller(new IxmebexConfig { EdgeId = Edge });
            await controller.PublishDnsServers(null);
            Assert.Equal(TimeSpan.FromMinutes(1), await controller.RegistryRunOnce());

            _registry = StartRegistry(_dir, _port, "hub=http://127.0.0.1:18080/");
            Assert.Equal(TimeSpan.FromMinutes(30), await controller.RegistryRunOnce());
        }

        [Fact]
        public async Task HubConnectionFailureAsksTheRegistryAgain()
        {
            _registry = StartRegistry(_dir, _port, "hub=http://127.0.0.1:18080/");
            await Controller(new IxmebexConfig { EdgeId = Edge }).Start();
            await Until(() => _registry.Queries == 1);

            await _bus.Publish(new IxmebexHubConnectionFailure { HubUrls = new[] { "http://127.0.0.1:18080/" } });
            await Until(() => _registry.Queries == 2);
        }

        [Fact]
        public async Task FatalConfigErrorIsReportedToTheRegistry()
        {
            _registry = StartRegistry(_dir, _port);
            var options = new IxmebexConfig { RegistrationServer = $"127.0.0.1:{_port}" };
            var platform = HostPlatformFactory.GetHostPlatform(HostPlatformFactory.HostPlatformType.Systemd);
            var ex = await Assert.ThrowsAsync<IxmebexConfigLoadException>(
                () => EdgeEngine.StartAsync(platform, Path.Combine(_dir, "missing", "ixmebex.conf"), options));
            Assert.Equal(Tuple.Create("-", ((int)ex.ExitCode).ToString()), Assert.Single(_registry.Fatals));
        }
    }
}

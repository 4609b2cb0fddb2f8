using System;
using System.Collections.Concurrent;
using System.IO;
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
    // RegistryController and IxmebexDnsProtocol, created as EdgeEngine creates them, against the DNS registry stand-in on a free local port.
    public class RegistryTests : IDisposable
    {
        const string Edge = "0123456789abcdef0123456789abcdef";
        readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "registry-" + Guid.NewGuid().ToString("N"))).FullName;
        readonly int _port = StandIn.FreePort();
        readonly MessageBus _bus = new MessageBus();
        readonly ApplicationExitingToken _exiting = new ApplicationExitingToken();
        RegistryDnsServer _registry;

        internal static RegistryDnsServer StartRegistry(string dir, int port, params string[] lines)
        {
            var file = Path.Combine(dir, "registry.txt");
            File.WriteAllLines(file, lines);
            var registry = new RegistryDnsServer(port, file);
            registry.Start();
            return registry;
        }

        public void Dispose()
        {
            _exiting.Signal();
            _registry?.Dispose();
            Directory.Delete(_dir, true);
        }

        [Fact]
        public async Task RegistryControllerPublishesUrlsAndActionsAndAsksAgainWhenTheHubFails()
        {
            _registry = StartRegistry(_dir, _port, "hub=http://127.0.0.1:18080/", $"{Edge} HUB = http://127.0.0.1:18082/", "activate=http://127.0.0.1:18081/",
                "otheredge action=3:Restart", "action=9:FactoryReset", "action=x:Restart", "action=4:Reboot", "error=12:Unknown edge", "update=http://127.0.0.1:18100/", "pin=1234", "other=1", "no value");
            var responses = new BlockingCollection<IxmebexRegistryResponse>();
            var actions = new BlockingCollection<ExpectedAction>();
            _bus.Subscribe<IxmebexRegistryResponse>(responses.Add);
            _bus.Subscribe<ExpectedAction>(actions.Add);
            var config = new IxmebexConfig { EdgeId = Edge, Pin = "1234", RegistrationServer = $"127.0.0.1:{_port}", DnsTimeout = 300 };
            await new RegistryController(_exiting, _bus, config, new IxmebexDnsProtocol(config, _bus), new GlobalStatus(), new LocalDnsClient(config)).Start();

            Assert.True(responses.TryTake(out var first, 10_000));
            Assert.Equal(new[] { "http://127.0.0.1:18081/" }, first.ActivateUrls);
            Assert.Equal(new[] { "http://127.0.0.1:18080/", "http://127.0.0.1:18082/" }, first.HubUrls);
            Assert.True(actions.TryTake(out var action, 10_000));
            Assert.Equal(9, action.ID);
            Assert.Equal(ExpectedActionType.FactoryReset, action.Type);
            Assert.Equal(ExpectedActionStatus.Pending, action.Status);

            // Once activated the PIN is not sent, so only hub URLs come; an action already queued is not queued again.
            config.SharedKey = "key";
            await _bus.Publish(new IxmebexHubConnectionFailure { HubUrls = new[] { "http://127.0.0.1:18080/" } });
            Assert.True(responses.TryTake(out var second, 10_000));
            Assert.Empty(second.ActivateUrls);
            Assert.False(actions.TryTake(out _, 1000));
            Assert.Equal(2, _registry.Queries);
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

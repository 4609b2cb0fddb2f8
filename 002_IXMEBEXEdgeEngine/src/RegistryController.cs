using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.RegistryActions;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine
{
    /// <summary>
    /// Asks the DNS registry for this edge's hub and activation URLs and actions at start, every RegistryInterval minutes
    /// and when the network changes or the hub connection fails; publishes them as <see cref="IxmebexRegistryResponse"/> and <see cref="ExpectedAction"/>s.
    /// </summary>
    public class RegistryController : BaseController
    {
        private readonly HashSet<int> _publishedActions = new HashSet<int>();

        public RegistryController(ApplicationExitingToken token, MessageBus bus, IIxmebexConfig config,
                                  IxmebexDnsProtocol ixmebexDnsProtocol, GlobalStatus globalStatus, LocalDnsClient localDnsClient)
            : base(token, bus)
        {
            Config = config;
            IxmebexDnsProtocol = ixmebexDnsProtocol;
            GlobalStatus = globalStatus;
            DnsClient = localDnsClient;

            Bus.Subscribe<IxmebexHubConnectionFailure>(failure => RegistryWanted.Set());
            Bus.Subscribe<IxmebexNetworkInfo>(async networkInfo =>
            {
                await PublishDnsServers(networkInfo).ConfigureAwait(false);
                RegistryWanted.Set();
            });
        }

        public override string LoggerName => "Registry";

        protected IIxmebexConfig Config { get; }
        protected IxmebexDnsProtocol IxmebexDnsProtocol { get; }
        protected GlobalStatus GlobalStatus { get; }
        protected LocalDnsClient DnsClient { get; }
        private AsyncAutoResetEvent RegistryWanted { get; } = new AsyncAutoResetEvent();

        protected TimeSpan Interval => (Config.RegistryInterval ?? DefaultIxmebexConfig.RegistryInterval).Minutes();

        protected TimeSpan RetryInterval => new[] { 1.Minutes(), Interval }.Min();

        protected override Task StartInternal()
        {
            RunTask("Registry", RegistryTask);
            return Task.FromResult(true);
        }

        private async Task RegistryTask()
        {
            await PublishDnsServers(GlobalStatus.NetworkInfo).ConfigureAwait(false);
            while (!ApplicationExiting.IsCancellationRequested)
            {
                var delay = await RegistryRunOnce().ConfigureAwait(false);
                await delay.Or(ApplicationExiting).Or(RegistryWanted).WaitAsync().ConfigureAwait(false);
            }
        }

        /// <summary>The DNS servers to ask: the RegistrationServer's own for "host:port", else the network's.</summary>
        internal async Task PublishDnsServers(IxmebexNetworkInfo networkInfo)
        {
            var host = IxmebexDnsProtocol.SplitServer(IxmebexDnsProtocol.RegistrationServer, out var port);
            IEnumerable<IPEndPoint> primary;
            if (port.HasValue)
            {
                var address = IPAddress.TryParse(host, out var ip) ? ip : await DnsClient.ResolveHostName(Logger, host).ConfigureAwait(false);
                primary = address == null ? new IPEndPoint[0] : new[] { new IPEndPoint(address, port.Value) };
            }
            else
            {
                primary = (networkInfo?.DnsServers ?? new string[0])
                          .Select(x => IPAddress.TryParse(x, out var ip) ? new IPEndPoint(ip, 53) : null)
                          .Where(x => x != null).ToList();
            }
            Logger.Debug(() => $"Registry {IxmebexDnsProtocol.RegistrationServer} through DNS servers {primary.Join(", ")}");
            await Bus.Publish(new RegistrationDnsServersChanged { Primary = primary, Fallback = new IPEndPoint[0] }).ConfigureAwait(false);
        }

        /// <summary>One question to the registry; gives the time until the next.</summary>
        private async Task<TimeSpan> RegistryRunOnce()
        {
            DnsRegistryResponse response;
            try
            {
                var pin = Config.SharedKey.IsNullOrWhiteSpace() ? Config.Pin : null;
                response = await IxmebexDnsProtocol.Query(Logger, Config.EdgeId, pin).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Logger.Warn($"Registry {IxmebexDnsProtocol.RegistrationServer} did not answer, retrying in {RetryInterval}: {ex.GetMessages()}");
                return RetryInterval;
            }

            Logger.Debug(() => $"Registry answered: {response}");
            foreach (var error in response.Errors)
                Logger.Warn($"Registry error {error.Key}: {error.Value}");

            await Bus.Publish(new IxmebexRegistryResponse { ActivateUrls = response.ActivateUrls, HubUrls = response.HubUrls }).ConfigureAwait(false);

            foreach (var action in response.Actions.Where(x => !_publishedActions.Contains(x.Key)))
            {
                if (!Enum.TryParse(action.Value, true, out ExpectedActionType type))
                {
                    Logger.Warn($"Registry asks for unknown action {action.Value}[{action.Key}]");
                    continue;
                }
                try
                {
                    await Bus.Publish(new ExpectedAction(action.Key, type, ExpectedActionStatus.Pending)).ConfigureAwait(false);
                    _publishedActions.Add(action.Key);
                }
                catch (Exception ex)
                {
                    Logger.Warn($"Action {type}[{action.Key}] not queued: {ex.GetMessages()}");
                }
            }
            return Interval;
        }
    }
}

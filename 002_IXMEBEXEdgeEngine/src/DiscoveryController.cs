using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using Nito.AsyncEx;

namespace IXMEBEX.Edge.Engine
{
    /// <summary>
    /// Sweeps the scan range of the hub's <see cref="ScanConfig"/> (or --force-ranges), less its exclude range, with
    /// <see cref="SnmpDiscoveryRunner"/> for each SNMP setting, on the range's interval; adds each device found to the
    /// <see cref="DeviceRepository"/> and publishes it (FoundDevice), keeps <see cref="DiscoveryStats"/> in
    /// <see cref="GlobalStatus"/> and answers <see cref="DiscoverSingleRequest"/>s.
    /// </summary>
    public class DiscoveryController : BaseController
    {
        /// <summary>How long a host name in the scan ranges keeps the address it resolved to.</summary>
        public static TimeSpan IncludeEndpointsDnsCacheTime { get; } = 10.Minutes();

        public static TimeSpan StatusLogInterval { get; } = 1.Minutes();

        protected AsyncAutoResetEvent ScanConfigChanged = new AsyncAutoResetEvent();

        public DiscoveryController(ApplicationExitingToken applicationExitingToken, MessageBus bus, IIxmebexConfig config, DeviceRepository devices,
                                   SnmpDiscoveryRunner snmpDiscovery, LocalDnsClient dnsClient, GlobalStatus globalStatus)
            : base(applicationExitingToken, bus)
        {
            Config = config;
            Devices = devices;
            SnmpDiscovery = snmpDiscovery;
            DnsClient = dnsClient;
            GlobalStatus = globalStatus;

            Bus.Subscribe<ScanConfig>(async scanConfig =>
            {
                ScanConfig = scanConfig;
                GlobalStatus.DiscoveryIncludedEndpoints = IncludedEndpoints;
                GlobalStatus.DiscoveryExcludedEndpoints = scanConfig?.ExcludeRange?.Hosts ?? new string[0];
                await Bus.Publish(SnmpProperties.ToList()).ConfigureAwait(false);
                ScanConfigChanged.Set();
            });
            Bus.Subscribe<DiscoverSingleRequest>(DiscoverSingle);
        }

        public override string LoggerName => "Discovery";

        protected IIxmebexConfig Config { get; }
        protected DeviceRepository Devices { get; }
        protected SnmpDiscoveryRunner SnmpDiscovery { get; }
        protected LocalDnsClient DnsClient { get; }
        protected GlobalStatus GlobalStatus { get; }
        protected ScanConfig ScanConfig { get; set; }

        /// <summary>--force-ranges when given, else the hub's scan range.</summary>
        public IEnumerable<string> IncludedEndpoints => Config.ForceScanRange ?? ScanConfig?.ScanRange?.Hosts ?? new string[0];

        public IEnumerable<SnmpProperties> SnmpProperties =>
            ScanConfig?.ScanRange?.SnmpProperties?.Any() == true ? ScanConfig.ScanRange.SnmpProperties : new[] { Common.Models.SnmpProperties.V1Public };

        protected TimeSpan DiscoveryInterval => ScanConfig?.ScanRange?.Interval > TimeSpan.Zero ? ScanConfig.ScanRange.Interval : 30.Minutes();

        protected override Task StartInternal()
        {
            RunTask("Discovery", DiscoveryLoop);

            return Task.FromResult(true);
        }

        private async Task DiscoveryLoop()
        {
            while (!ApplicationExiting.IsCancellationRequested)
            {
                var wait = DiscoveryInterval;
                try
                {
                    if (IncludedEndpoints.Any())
                        await RunDiscovery().ConfigureAwait(false);
                    else
                        Logger.Debug("No scan range yet");
                }
                catch (Exception ex)
                {
                    Logger.Error($"Failed during discovery: {ex.GetMessages()}");
                    Logger.Debug(ex);
                }

                GlobalStatus.DiscoveryNextStart = DateTimeOffset.Now.Add(wait);
                await wait.Or(ScanConfigChanged).Or(ApplicationExiting).WaitAsync().ConfigureAwait(false);
            }
        }

        protected IpRangeCollection ParseRange(IEnumerable<string> hosts) =>
            IpRangeCollection.Parse(hosts.Where(x => !string.IsNullOrWhiteSpace(x)), hostname => DnsClient.ResolveHostName(Logger, hostname), IncludeEndpointsDnsCacheTime);

        public async Task RunDiscovery()
        {
            var include = ParseRange(IncludedEndpoints);
            var exclude = ParseRange(GlobalStatus.DiscoveryExcludedEndpoints ?? new string[0]);
            var snmpProperties = SnmpProperties.ToList();
            var stats = new DiscoveryStats(include, status => Logger.Info(status), StatusLogInterval);
            GlobalStatus.DiscoveryCurrentStats = stats;

            Logger.Info($"Starting discovery of {include} (excluding {exclude}) using {string.Join(", ", snmpProperties)}");

            using (var slots = new SemaphoreSlim((Config.SnmpMaxConcurrent ?? DefaultIxmebexConfig.SnmpMaxConcurrent).MinimumValue(1)))
            {
                var tasks = new List<Task>();
                foreach (var item in include.ResolveIPs(ApplicationExiting))
                {
                    if (ApplicationExiting.IsCancellationRequested)
                        break;
                    if (item.Item2 == null || exclude.Contains(item.Item2))
                        continue;

                    await slots.WaitAsync(ApplicationExiting).ConfigureAwait(false);
                    tasks.Add(Task.Run(async () =>
                    {
                        try
                        {
                            stats.StartScan(item.Item1);
                            var found = await DiscoverAsync(new IPEndPoint(item.Item2, SnmpEndpoint.DefaultPort), snmpProperties).ConfigureAwait(false);
                            stats.CompleteScan(item.Item1, found.Item2);
                        }
                        finally
                        {
                            slots.Release();
                        }
                    }));
                }

                await Task.WhenAll(tasks).ConfigureAwait(false);
            }

            stats.MarkDiscoveryComplete();
            GlobalStatus.DiscoveryLastCompleted = DateTimeOffset.Now;
            GlobalStatus.DiscoveryLastRuntime = stats.Duration.ToString("g");
            Logger.Info(stats.ToString(true));
        }

        /// <summary>The known device at the endpoint, or the one SNMP discovery finds there (added and published), or null.</summary>
        protected async Task<Tuple<SnmpDevice, DeviceDiscoveryResult>> DiscoverAsync(IPEndPoint endpoint, IEnumerable<ISnmpProperties> snmpProperties)
        {
            if (Devices.Get(endpoint) is SnmpDevice existing)
                return Tuple.Create(existing, DeviceDiscoveryResult.FoundExisting);

            var device = await SnmpDiscovery.InitialQueryAsync(Logger, endpoint, snmpProperties).ConfigureAwait(false);
            if (device == null)
                return Tuple.Create<SnmpDevice, DeviceDiscoveryResult>(null, DeviceDiscoveryResult.NotFound);

            Devices.Add(device);
            Logger.Info($"Found {device}: {device.DiscoveryInfo?.SysDescr}");
            await Bus.Publish<Device>(device).ConfigureAwait(false);
            return Tuple.Create(device, DeviceDiscoveryResult.FoundNew);
        }

        /// <summary>
        /// Discovers one device (known, or by its address), scans the request's extra instructions into its discovery
        /// details and answers with <see cref="MdsRequestedScanDeviceResult"/>; where nothing answers there is no answer.
        /// </summary>
        protected async Task DiscoverSingle(DiscoverSingleRequest request)
        {
            try
            {
                SnmpDevice device = null;
                if (Devices.TryGetByKeyOrIP(request.KeyOrIPAddress, out var known))
                    device = known as SnmpDevice;
                else if (IPEndpointHelper.TryParse(request.KeyOrIPAddress, AppConfig.SNMPDefaultPort, out var endpoint))
                    device = (await DiscoverAsync(endpoint, SnmpProperties).ConfigureAwait(false)).Item1;

                if (device == null)
                {
                    Logger.Warn($"DiscoverSingle: no SNMP device found at {request.KeyOrIPAddress}");
                    return;
                }

                if (request.ScanInstructions != null)
                {
                    var additional = await SnmpDiscovery.AdditionalQueryAsync(Logger, device, request.ScanInstructions).ConfigureAwait(false);
                    foreach (var kvp in additional)
                        device.DiscoveryInfo.AdditionalData[kvp.Key] = kvp.Value;
                }

                await Bus.Publish(new MdsRequestedScanDeviceResult { Device = device }).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Logger.Error($"DiscoverSingle of {request.KeyOrIPAddress} failed: {ex.GetMessages()}");
                Logger.Debug(ex);
            }
        }
    }
}

/*
 * Discovers devices on configured workflow API servers and keeps the shared device repository in
 * step with them. Scan config messages from the bus replace the server set and can change the
 * discovery interval; either change resets the last-discovery time and signals the background loop
 * started by StartInternal. That loop wakes every minute, or sooner when signalled, and once the
 * interval has passed it queries all servers concurrently. It adds and publishes device ids it has
 * not seen and removes devices a server no longer lists. A certificate callback returns true for
 * hosts of configured servers.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning.Workflow;
using Nito.AsyncEx;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine
{
    public class WorkflowDiscoveryController : BaseController
    {
        public UpdatableCollection<WorkflowApiClient> Servers { get; } = new UpdatableCollection<WorkflowApiClient>();

        /// <summary>
        /// Applies until a scan config supplies an Interval.
        /// </summary>
        protected TimeSpan DiscoveryInterval { get; set; } = 5.Minutes();

        /// <summary>
        /// Set by the config handler so DiscoveryLoop stops waiting early instead of sleeping out
        /// the full check interval.
        /// </summary>
        protected AsyncAutoResetEvent ScanConfigChanged = new AsyncAutoResetEvent();

        public static TimeSpan DiscoveryCheckInterval { get; } = 1.Minutes();

        public WorkflowDiscoveryController(ApplicationExitingToken applicationExitingToken, MessageBus bus, DeviceRepository devices, IWebProxy proxy)
            : base(applicationExitingToken, bus)
        {
            Devices = devices;

            ServerCertificateValidationHelper.Instance.AddCallback(CertificateValidationCallback);

            Bus.Subscribe<ScanConfig>(scanConfig =>
            {
                var forceDiscovery = false;

                var interval = scanConfig.WorkflowEndpoints?.Interval;
                // A missing interval keeps the current one, and an equal one does not force
                // discovery.
                if (interval.HasValue)
                {
                    if (interval != DiscoveryInterval)
                    {
                        DiscoveryInterval = interval.Value;
                        forceDiscovery = true;
                    }
                }

                // Null WorkflowEndpoints or Hosts gives an empty set, so Sync treats every current
                // server as removed and its devices are purged.
                var hosts = scanConfig.WorkflowEndpoints?.Hosts
                    ?.Select(x => new WorkflowApiClient(x.Url, x.ApiKey, applicationExitingToken, proxy)) ?? Enumerable.Empty<WorkflowApiClient>();

                Servers.Sync(hosts,
                    added =>
                    {
                        Logger.Info($"Added server {added}");

                        forceDiscovery = true;
                    },
                    removed => Task.Run(async () =>
                    {
                        try
                        {
                            var removedCount = await RemoveDevicesForServer(removed).ConfigureAwait(false);

                            Logger.Info($"Removed server {removed} and {removedCount} devices");
                        }
                        catch (Exception ex)
                        {
                            Logger.Warn($"Failed to remove devices for {removed}: {ex.GetMessages()}");
                        }
                    }),
                    unchanged => Logger.Debug($"Ignored existing server {unchanged}"));

                if (forceDiscovery)
                {
                    // Wake and restart discovery
                    LastDiscovery = DateTime.MinValue;
                    ScanConfigChanged.Set();
                }
            });
        }

        public override string LoggerName => "Workflow";

        public DeviceRepository Devices { get; }

        protected DateTime LastDiscovery { get; set; }

        /// <summary>
        /// Returns null for any other host rather than false, so the result takes no position on
        /// hosts outside the server list.
        /// </summary>
        internal Task<bool?> CertificateValidationCallback(Uri sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) =>
            // Only validate against workflow servers
            Task.FromResult(Servers.Any(x => x.Server.Host == sender.Host) ? true : (bool?)null);

        protected override Task StartInternal()
        {
            // The loop runs as a named background task, so start completes at once.
            RunTask("Discovery", DiscoveryLoop);

            return Task.FromResult(true);
        }

        private async Task DiscoveryLoop()
        {
            while (!ApplicationExiting.IsCancellationRequested)
            {
                try
                {
                    var lastDiscovery = LastDiscovery;
                    // Example: LastDiscovery at 10:00 with a 5 minute interval means checks before
                    // 10:05 do nothing. If any server throws, WhenAll faults, LastDiscovery is not
                    // updated and the pass is retried on the next wake.
                    if (lastDiscovery.Add(DiscoveryInterval) < DateTime.Now)
                    {
                        await Task.WhenAll(Servers.Select(RunDiscovery)).ConfigureAwait(false);

                        LastDiscovery = DateTime.Now;
                    }
                }
                catch (Exception ex)
                {
                    Logger.Error($"Failed during discovery: {ex.GetMessages()}");
                    Logger.Debug(ex);
                }

                // Waits at most one minute, ending sooner on a config signal or application exit.
                await DiscoveryCheckInterval.Or(ScanConfigChanged)
                    .Or(ApplicationExiting)
                    .WaitAsync().ConfigureAwait(false);
            }
        }

        protected async Task RunDiscovery(WorkflowApiClient server)
        {
            Logger.Info($"Starting discovery for workflow devices on {server}");

            var localDevices = await server.GetLocalDeviceListAsync().ConfigureAwait(false);

            Logger.Debug($"Found {localDevices.DMLocalDeviceIds.Count:n0} devices on {server} (SystemId {localDevices.SystemId})");

            var discovered = 0;
            foreach (var id in localDevices.DMLocalDeviceIds)
            {
                var key = WorkflowDevice.GetKey(server.Server, id);

                // Devices already in the repository are skipped, so repeated passes only add and
                // publish new ids.
                if (Devices.TryGetValue(key, out var _))
                    continue;

                var device = new WorkflowDevice(server, localDevices.SystemId, id);

                Devices.Add(device);

                await Bus.Publish<Device>(device).ConfigureAwait(false);
                discovered++;

                await Task.Yield(); // Make interruptible
            }

            // Remove any devices that were not listed
            var removed = await RemoveUnknownDevices(server, localDevices.DMLocalDeviceIds).ConfigureAwait(false);

            Logger.Info(removed > 0
                ? $"Discovery complete on {server}: {localDevices.DMLocalDeviceIds.Count:n0} devices ({discovered} new, {removed:n0} removed)"
                : $"Discovery complete on {server}: {localDevices.DMLocalDeviceIds.Count:n0} devices ({discovered} new)");
        }

        /// <summary>
        /// A null id list makes every device of this server count as unknown.
        /// </summary>
        public Task<int> RemoveDevicesForServer(WorkflowApiClient server) => RemoveUnknownDevices(server, null);

        public async Task<int> RemoveUnknownDevices(WorkflowApiClient server, List<int> knownDeviceIds)
        {
            var removed = 0;

            // A device is counted only when Remove returns true. A failure on one device is logged
            // and the loop moves on to the rest.
            foreach (var device in Devices.GetDevices(
                d => d is WorkflowDevice wd && wd.Server.Equals(server) && 
                    (knownDeviceIds == null || !knownDeviceIds.Contains(wd.WorkflowDeviceId))))
            {
                try
                {
                    if (Devices.Remove(device))
                    {
                        await Bus.Publish(new DeviceRemoved { Device = device }).ConfigureAwait(false);

                        Logger?.Info($"No longer tracking {device}");
                        removed++;
                    }
                }
                catch (Exception ex)
                {
                    Logger?.Warn($"Failed to remove device {device}: {ex.GetMessages()}");
                }
            }

            return removed;
        }
    }
}

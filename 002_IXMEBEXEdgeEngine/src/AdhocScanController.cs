/*
 * Handles ad hoc scan requests that arrive on the message bus. For each address resolved from a
 * request, it finds or discovers an SNMP device, runs an optional MIB walk and an optional web
 * crawl, and writes their output into an in-memory zip archive. Each run is bounded by a timeout,
 * and a device snapshot or error reports are added to the same archive. One zip per address is
 * then published back on the bus, tagged with flags for the requested scan kinds. The SNMP
 * property list last received on the bus drives discovery of devices the repository doesn't know.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine
{
    public class AdhocScanController : BaseController
    {
        public AdhocScanController(
            ApplicationExitingToken token,
            DeviceRepository repository,
            IAsyncSnmp snmpSocket,
            MessageBus bus,
            SnmpDiscoveryRunner snmpDiscovery,
            LocalDnsClient localDnsClient
        ) : base(token, bus)
        {
            Devices = repository;
            SnmpSocket = snmpSocket;
            DnsClient = localDnsClient;
            SnmpDiscovery = snmpDiscovery;

            // Both subscriptions are registered here, so requests are handled as soon as the
            // controller is built; StartInternal adds nothing.
            Bus.Subscribe<AdhocScanRequest>(RunScanRequest);
            Bus.Subscribe<List<SnmpProperties>>(snmpProps =>
            {
                // Replaces the whole list reference, so later discoveries use only the newest list
                // and nothing is merged.
                CurrentSnmpProps = snmpProps;
            });
        }

        /// <summary>
        /// Null until the first property list arrives on the bus, or again if a null list is
        /// published.
        /// </summary>
        private List<SnmpProperties> _currentSnmpProps;
        private List<SnmpProperties> CurrentSnmpProps
        {
            get
            {
                // While nothing has been received, each read builds a fresh one-element list, so
                // callers never see null or an empty default.
                return _currentSnmpProps ?? new List<SnmpProperties>
                {
                    SnmpProperties.V1Public,
                };
            }
            set { _currentSnmpProps = value; }
        }

        protected override Task StartInternal()
        {
            // Don't do anything not triggered by a request
            return Task.FromResult(true);
        }

        public override string LoggerName => "AdhocRequest";

        protected IAsyncSnmp SnmpSocket { get; }
        protected SnmpDiscoveryRunner SnmpDiscovery { get; }
        protected DeviceRepository Devices { get; }
        protected LocalDnsClient DnsClient { get; }

        protected async Task RunScanRequest(AdhocScanRequest request)
        {
#pragma warning disable CS0618 // Type or member is obsolete
            var ips = 
                IpRangeCollection.Parse(request.IPs, hostname => 
                    DnsClient.ResolveHostName(Logger, hostname), DiscoveryController.IncludeEndpointsDnsCacheTime)
                    .ResolveIPs(CancellationToken.None);
#pragma warning restore CS0618 // Type or member is obsolete

            // Each address gets its own archive and its own publish, and a failure for one address
            // is caught below so the loop moves on.
            foreach (var ipPair in ips)
            {
                var filenameLabel = "";

                string ipPairLabel;

                if (ipPair.Item1 is string @string)
                    ipPairLabel = filenameLabel = @string;
                else if (ipPair.Item1 is NetTools.IPAddressRange ipRange)
                {
                    filenameLabel = ipPair.Item2.ToString();
                    ipPairLabel = ipRange.ToString();
                }
                else
                    ipPairLabel = filenameLabel = ipPair.Item1.ToString();

                // Discovery always targets the default SNMP port, whatever the request holds.
                var snmpEndpoint = new IPEndPoint(ipPair.Item2, SnmpEndpoint.DefaultPort);

                try
                {
                    // Zip the responses (in-memory)
                    using (var outputMemoryStream = new MemoryStream())
                    {
                        // leaveOpen is true so the memory stream survives disposal of the archive.
                        // The archive must be disposed, ending this using block, before ToArray
                        // below, or the zip would be incomplete.
                        using (var zipArchive = new ZipArchive(outputMemoryStream, ZipArchiveMode.Create, true))
                        {
                            // Collects file writes that aren't awaited on the spot; all of them
                            // are awaited before the archive is disposed.
                            var tasks = new List<Task>();

                            try
                            {
                                var device = await GetDevice(snmpEndpoint).ConfigureAwait(false);

                                // Null means the repository had no SNMP device and discovery with
                                // every current property set failed, so the error file lists each
                                // set that was tried.
                                if (device == null)
                                {
                                    Logger.Error($"Discovery failed for {snmpEndpoint}");

                                    tasks.Add(zipArchive.AddFileAsync($"{filenameLabel}_error.md", string.Join(Environment.NewLine,
                                        new[]
                                            {
                                                $"Adhoc Scan {snmpEndpoint.Address}".H1(),
                                                "",
                                                "Existing device not known and SNMP discovery failed. Tried:",
                                                "",
                                            }.Concat(
                                                CurrentSnmpProps.Select(x => x.ToString().Bullet())
                                            )
                                        )
                                    ));
                                }
                                else
                                {
                                    Logger.Info($"Starting Adhoc Scan on {device.Key} ({device.SnmpProperties})");

                                    // One job at a time: a ZipArchive takes one writer at a time.
                                    if (request.MibWalk)
                                        await Task.Run(async () =>
                                        {
                                            // This token source is new and not yet cancelled, so
                                            // the criteria check always runs. The walk is then
                                            // raced against a delay of TotalMibwalkTimeout
                                            // converted by Minutes().
                                            using (var cancellationTokenSource = new CancellationTokenSource())
                                            {
                                                await CheckMibWalkCriteria(device, cancellationTokenSource.Token).ConfigureAwait(false);

                                                var walkTask = RunMibwalkAsync(device, cancellationTokenSource.Token);

                                                var firstTask = await Task.WhenAny(
                                                    walkTask,
                                                    Task.Delay(request.TotalMibwalkTimeout.Minutes(), cancellationTokenSource.Token)
                                                ).ConfigureAwait(false);

                                                // If the walk finishes first, cancelling the token
                                                // ends the pending delay, and the full output goes
                                                // to a _mibwalk file.
                                                if (firstTask == walkTask)
                                                {
                                                    var walkResult = await walkTask;

                                                    cancellationTokenSource.Cancel();

                                                    await zipArchive.AddFileAsync($"{filenameLabel}_mibwalk.md",
                                                        walkResult).ConfigureAwait(false);
                                                }
                                                else
                                                {
                                                    // On timeout the walk is asked to stop and whatever
                                                    // it returns is stored under _mibwalk_timeout. If
                                                    // RunAsync throws on cancellation instead, the catch
                                                    // below writes an error file.
                                                    cancellationTokenSource.Cancel();

                                                    var mibwalkOutput = await walkTask;

                                                    Logger.Info($"Failed to complete requested mibwalk within the timeout of {request.TotalMibwalkTimeout} minutes for {snmpEndpoint}");

                                                    await zipArchive.AddFileAsync($"{filenameLabel}_mibwalk_timeout.md",
                                                        mibwalkOutput).ConfigureAwait(false);
                                                }
                                            }
                                        }).ConfigureAwait(false);

                                    if (request.WebScan)
                                        await Task.Run(async () =>
                                        {
                                            using (var cancellationTokenSource = new CancellationTokenSource())
                                            {
                                                // The crawler writes its own entries straight into
                                                // the archive and is given the whole token source
                                                // rather than just a token.
                                                var scanTask = RunWebscanAsync(device, zipArchive, cancellationTokenSource);

                                                var firstTask = await Task.WhenAny(
                                                    scanTask,
                                                    Task.Delay(request.TotalWebScanTimeout.Minutes(), cancellationTokenSource.Token)
                                                ).ConfigureAwait(false);

                                                if (firstTask == scanTask)
                                                {
                                                    await scanTask;

                                                    cancellationTokenSource.Cancel();
                                                }
                                                else
                                                {
                                                    // The scan is awaited after cancelling so the
                                                    // crawler has stopped writing to the archive before
                                                    // the timeout file is added.
                                                    cancellationTokenSource.Cancel();

                                                    await scanTask;

                                                    await zipArchive.AddFileAsync($"{filenameLabel}_webscan_timeout.md",
                                                        string.Join(Environment.NewLine,
                                                            $"Adhoc web Scan {device.Endpoint.Address}".H1(),
                                                            "",
                                                            $"Failed to complete requested adhoc web scan within the timeout of {request.TotalWebScanTimeout} minutes for {device.Endpoint.Address}",
                                                            "",
                                                           request.ToString().Pre()
                                                        )
                                                    ).ConfigureAwait(false);

                                                    Logger.Info($"Failed to complete requested webscan within the timeout of {request.TotalWebScanTimeout} minutes for {device.Endpoint.Address}");
                                                }
                                            }
                                        }).ConfigureAwait(false);

                                    // A failed snapshot only logs a warning, and the zip is still
                                    // published with whatever else was written.
                                    try
                                    {
                                        tasks.Add(zipArchive.AddFileAsync($"{filenameLabel}_device.json",
                                            device.ToDeviceSnapshot(ipPairLabel)
                                                .ToSerializedString(LoggingHelpers.SerializeMode.JsonIdented)));
                                    }
                                    catch (Exception e)
                                    {
                                        Logger.Warn($"Failed creating Device JSON snapshot for {snmpEndpoint}: {e.GetBaseException().Message}");
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                Logger.Error($"Error during Adhoc scan of {snmpEndpoint}: {e.GetBaseException().Message}");
                                Logger.Debug(e.ToString());

                                tasks.Add(zipArchive.AddFileAsync($"{filenameLabel}_error.md",
                                    string.Join(Environment.NewLine,
                                        $"Adhoc Scan {snmpEndpoint.Address}".H1(),
                                        "",
                                        e.GetBaseException().Message,
                                        "",
                                        e.ToString().Pre()
                                    )
                                ));
                            }

                            // Exceptions from queued writes surface here and reach the outer
                            // catch, so no zip is published for this address.
                            await Task.WhenAll(tasks).ConfigureAwait(false);
                        }

                        // Flags reflect what was requested, not what succeeded. Both scans
                        // requested gives Mibwalk | Webscan, and neither leaves the default value.
                        var fileType = default(PulseFileType);

                        if (request.MibWalk)
                            fileType |= PulseFileType.Mibwalk;
                        if (request.WebScan)
                            fileType |= PulseFileType.Webscan;

                        // The file name is the label plus the UTC time to the second, then
                        // sanitized. Context is passed through so the receiver can match the file
                        // to its request.
                        await Bus.Publish(new MemoryFileRequest
                        {
                            FileBytes = outputMemoryStream.ToArray(),
                            FileName = $"Scan_{filenameLabel}_{DateTime.UtcNow:yyyy-MM-dd_HH-mm-ss}.zip".SanitizeFilename(),
                            FileType = fileType,
                            Context = request.Context,
                        }).ConfigureAwait(false);
                    }
                }
                catch (Exception e)
                {
                    // Logs and continues with the next address; nothing is published for this one.
                    Logger.Error(e, $"General failure during Adhoc scan of {snmpEndpoint}, {e.GetMessages()}");
                    Logger.Debug(e.ToString());
                }
            }
        }

        protected async Task<SnmpDevice> GetDevice(IPEndPoint endpoint)
        {
            // The as-cast means a known device that isn't an SnmpDevice is treated as unknown and
            // goes through discovery.
            var device = Devices.Get(endpoint) as SnmpDevice;
            if (device != null) return device;

            Logger.Info($"Performing SNMP discovery on {endpoint} using {string.Join(", ", CurrentSnmpProps.Select(x => x.ToString()))}");

            // The discovered device is returned to the caller only; nothing here adds it to the
            // repository.
            return await SnmpDiscovery.InitialQueryAsync(Logger, endpoint, CurrentSnmpProps).ConfigureAwait(false);
        }

        protected async Task CheckMibWalkCriteria(SnmpDevice device, CancellationToken cancellationToken)
        {
            // Only the early return uses the token; the runner's criteria check itself gets no
            // token.
            if (cancellationToken.IsCancellationRequested)
                return;

            await SnmpDiscovery.CheckMibWalkCriteria(device);
        }

        protected async Task<string> RunMibwalkAsync(SnmpDevice device, CancellationToken cancellationToken)
        {
            // A new Mibwalk is built per call, sharing the controller's single SNMP socket.
            var mibwalk = new Mibwalk(device, SnmpSocket);

            return await mibwalk.RunAsync(cancellationToken, Logger).ConfigureAwait(false);
        }

        protected async Task RunWebscanAsync(SnmpDevice device, ZipArchive archive,
            CancellationTokenSource cancellationTokenSource)
        {
            var crawler = new WebCrawl(device);

            // The logger is passed only when debug logging is on; otherwise the crawler gets null.
            await crawler.RunAsync(archive, cancellationTokenSource,
                Logger.IsDebugEnabled ? Logger : null
            ).ConfigureAwait(false);
        }
    }
}

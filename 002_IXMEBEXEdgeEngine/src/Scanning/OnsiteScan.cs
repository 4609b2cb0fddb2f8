/*
 * Scans one SNMP device with the BriroVan collection engine and returns its results as scanned
 * data. All OnsiteScan instances share one lazily built engine and one lazily serialized parameter
 * string. Each scan gets its own onsite SNMP wrapper from the factory on a thread-pool task. The
 * engine's output is converted with ToPulseData. The log level depends on whether error details
 * came back and whether any items survived. Exceptions are logged and yield a null result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Common.Models;
using BriroVan.Engine;
using NLog;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Helpers;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public class OnsiteScan : IScanRunner, ISnmpScanRunner
    {
        /// <summary>
        /// Lazy with its default thread-safe mode builds the engine once on first use. Concurrent
        /// scans then all call the same engine object.
        /// </summary>
        private static readonly Lazy<BriroVanCollectionEngine> _collectionEngine = new Lazy<BriroVanCollectionEngine>(() => new BriroVanCollectionEngine());
            
        /// <summary>
        /// Serialized once and reused by every scan, so these parameters cannot vary per device.
        /// </summary>
        private static readonly Lazy<string> _serializedEngineParams = new Lazy<string>(() => BriroVanCollectionEngine.Serialize(new EngineParameters
            {
                ZenviviaAgentTimeout = 2200,
                HttpTimeout = 4000,
                // This setting determines how many SNMP calls that the core FE engine will run in parallel.
                // We need to lock this to 1, since our SNMP abstraction layer (IXMEBEX.Edge.Engine.Communication.SnmpClient)
                // will always run all operations on a dedicated thread.
                // Have a look at that classes method 'ConsumeQueue' for more reading on that.
                ThreadsLimit = 1
            }));

        /// <summary>
        /// A compile-time flag set asking the engine for the supplies, identity, attributes and
        /// meters property groups on every scan.
        /// </summary>
        private const PropertyGroup _propertyGroups = PropertyGroup.Supplies |
                                                      PropertyGroup.Identity | PropertyGroup.Attributes |
                                                      PropertyGroup.Meters;

        private static readonly Logger Logger = LogManager.GetLogger("OnsiteScanRunner");

        protected readonly Communication.IAsyncSnmp SnmpSocket;
        protected readonly SnmpWrapperFactory embeddedSnmpWrapperFactory;

        public OnsiteScan(Communication.IAsyncSnmp snmpSocket, SnmpWrapperFactory factory, Communication.SnmpQueuePriority priority = Communication.SnmpQueuePriority.OnsiteNetworkScanEngine)
        {
            SnmpSocket = snmpSocket;
            Priority = priority;
            embeddedSnmpWrapperFactory = factory;
        }
        /// <summary>
        /// Set by the constructor; OnsiteScanFactory always passes OnsiteNetworkScanEngine.
        /// </summary>
        public Communication.SnmpQueuePriority Priority
        {
            get;
            set;
        }

        /// <summary>
        /// Validates that Onsite engine integration can run cleanly
        /// </summary>
        public static void ThrowIfOnsiteValidationFails()
        {
            // Static, so it can be called before any scanner exists; any exception from the guard
            // reaches the caller unchanged.
            PrinterAudit.IntegrityGuard.ThrowIfInvalid();
        }

        /// <summary>
        /// Executes the scan and returns collected data
        /// </summary>
        public Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken)
        {
            var snmpDevice = device as SnmpDevice;
            // A null device or any device that is not an SnmpDevice throws before a task is
            // started.
            if (snmpDevice == null)
                throw new ArgumentException("device");

            return this.Execute(snmpDevice, cancellationToken);
        }

        /// <summary>
        /// Executes the scan and returns collected data
        /// </summary>
        public Task<IEnumerable<ScannedData>> Execute(SnmpDevice device, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                // The try also covers wrapper creation, so factory failures are logged and yield
                // null like scan failures.
                try
                {
                    // The wrapper is disposed when the engine call and the logging are done, so it
                    // lives for one scan.
                    using (var wrapper = embeddedSnmpWrapperFactory.CreateOnsiteSnmp(device))
                    {
                        Logger.Debug(() => $"Starting Onsite scan for {device.ServerDeviceId} ({device.IpAddress})");

                        // The engine receives the device IP in string form together with the
                        // shared parameters and property groups.
                        var zenviviaData = _collectionEngine.Value.ExecuteEngine(wrapper, _serializedEngineParams.Value, device.IpAddress.ToString(), _propertyGroups);
                        var pulseData = zenviviaData.ToPulseData();

                        // Check for errors
                        if (string.IsNullOrWhiteSpace(zenviviaData.ErrorDetails))
                            Logger.Debug(() => $"Completed Onsite scan for {device.ServerDeviceId} ({device.IpAddress}): {pulseData.Count()} items");
                        else if (pulseData.Count() > 0)
                            //There's some basic data
                            Logger.Warn($"Completed Onsite scan for {device.ServerDeviceId} ({device.IpAddress}) with errors: {pulseData.Count()} items; {zenviviaData.ErrorCode} {zenviviaData.ErrorDetails}");
                        else
                            //Totally failed
                            Logger.Error($"Failed Onsite scan for {device.ServerDeviceId} ({device.IpAddress}): {zenviviaData.ErrorCode} {zenviviaData.ErrorDetails}");

                        return pulseData;
                    }
                }
                catch (Exception ex)
                {
                    // A short message chain is logged at Error and the full exception at Debug, so
                    // complete stack traces appear only when debug logging is on.
                    Logger.Error(ex, $"Onsite scan failed for {device.ServerDeviceId} ({device.IpAddress}): {ex.GetMessages()}");
                    Logger.Debug(ex, $"Onsite scan failed for {device.ServerDeviceId} ({device.IpAddress}): {ex}");
                    // Callers must treat a null result as a failed scan.
                    return null;
                }
            });
        }
    }
}

/*
 * Scans one SNMP device with the fallback scan controller and converts its output into scanned
 * data. The Device overload checks the type and forwards to the SnmpDevice overload. That overload
 * starts a thread-pool task, creates a legacy SNMP wrapper from the factory and passes it, the
 * device IP and the v1 community to cls_ScanController.Scan_IP. It then converts the result with
 * ToScannedData. An exception is logged and the task yields null instead of faulting.
 */
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Fallback.PELRARIO.NORVEVO;
using DataConversion;
using NLog;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public class Ixmebex4Scan : IScanRunner, ISnmpScanRunner
    {
        private static readonly Logger Logger = LogManager.GetLogger("Ixmebex4ScanRunner");

        protected readonly IAsyncSnmp SnmpSocket;
        protected readonly SnmpWrapperFactory LegacysnmpWrapperFactory;

        public Ixmebex4Scan(IAsyncSnmp snmpSocket, SnmpWrapperFactory factory, SnmpQueuePriority priority = SnmpQueuePriority.LegacyNetworkScanEngine)
        {
            SnmpSocket = snmpSocket;
            Priority = priority;
            LegacysnmpWrapperFactory = factory;
        }

        /// <summary>
        /// Executes the scan and returns collected data
        /// </summary>
        public Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken)
        {
            var snmpDevice = device as SnmpDevice;
            // A null device or any device that is not an SnmpDevice fails here, before any task is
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
                // The wrapper is disposed when the scan returns or throws, so it lives for exactly
                // one scan.
                using (var wrapper = LegacysnmpWrapperFactory.CreateLegacySnmp(device))
                {
                    try
                    {
                        // Only the device's v1 community string is offered, as the single entry of
                        // the community list.
                        var pulseData = cls_ScanController.Scan_IP(device.IpAddress, wrapper, new string[] { device.SnmpProperties.V1Community });

                        return pulseData.ToScannedData();
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex, $"Error retrieving data using PELRARIO's scan engine. {ex.Message} for IP({device.IpAddress})");
                        // Callers receive a completed task whose result is null, not an empty
                        // sequence, when the scan fails.
                        return null;
                    }
                }
            });
        }
        /// <summary>
        /// Set by the constructor, which defaults it to LegacyNetworkScanEngine.
        /// </summary>
        public Communication.SnmpQueuePriority Priority { get; set; }
    }
}

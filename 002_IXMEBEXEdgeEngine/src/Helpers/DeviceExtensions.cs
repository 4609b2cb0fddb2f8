/*
 * Converts an engine Device into a DiscoveredDevice or a DeviceSnapshot, filling network- and
 * SNMP-only fields when the runtime type matches and leaving them null otherwise. The snapshot
 * adds per-interval scan timing with a derived status and a flattened, sorted list of scanned
 * values; the overload taking a source string wraps it and sets Source.
 */
using System;
using System.Linq;
using System.Linq.Expressions;

namespace IXMEBEX.Edge.Engine.Helpers
{
    using IXMEBEX.Edge.Common;
    using IXMEBEX.Edge.Common.Models;
    using IXMEBEX.Edge.Common.Models.Web;

    public static class DeviceExtensions
    {
        public static DiscoveredDevice ToDiscoveredDevice( this Device device )
        {
            // The as casts give null for other device types, which leaves Snmp or IpAddress null.
            var snmpDevice = device as Models.SnmpDevice;
            var networkDevice = device as Models.NetworkDevice;

            // GenericDiscoveryData is copied into a new dictionary, or stays null when the device
            // has none.
            return new DiscoveredDevice
            {
                Key = device.Key,
                Thumbprint = device.Thumbprint,
                DeviceState = device.DeviceState,
                Snmp = snmpDevice?.DiscoveryInfo,
                AlwaysUseMdfExact = device.AlwaysUseMdfExact,
                Name = device.Name,
                IpAddress = networkDevice?.Endpoint?.Address?.ToString(),
                GenericDiscoveryData = device.GenericDiscoveryData?.ToDictionary(x => x.Key, x => x.Value),
            };
        }

        public static DeviceSnapshot ToDeviceSnapshot( this Device device )
        {
            var thisDevice = device as Models.NetworkDevice;
            var thisSnmpDevice = device as Models.SnmpDevice;

            // IntervalTimes gets one entry per ScanIntervals value, drops entries with neither
            // timestamp and sorts by enum value; Data is null when device.Data is, since the
            // null-conditional chain also skips the sort and ToList.
            var result = new DeviceSnapshot
            {
                ServerDeviceId = device.ServerDeviceId,
                Key = device.Key,
                Endpoint = thisDevice?.Endpoint,
                IpAddress = thisDevice?.Endpoint.Address,
                SnmpProfile = thisSnmpDevice?.SnmpProperties?.ToString(),
                Thumbprint = device.Thumbprint,
                DeviceState = device.DeviceState?.State,
                DiscoveryInfo = thisSnmpDevice?.DiscoveryInfo,
                CollectionEngine = device.GetCollectionEngineType(),

                IntervalTimes = Enum.GetValues( typeof(ScanIntervals) )
                                    .Cast<ScanIntervals>()
                                    .Select( intervalType =>
                                    {
                                        var scanStatus = device?.GetScanStatus().FirstOrDefault( x => x.ScanIntervalType == intervalType );
                                        var lastStarted = scanStatus?.LastStarted;
                                        var nextScanDue = scanStatus?.NextScanDue;

                                        // MinValue means never set and becomes null; other times
                                        // are converted to local time. Status compares the raw
                                        // values: started 10:10 and due 10:05 gives In Progress;
                                        // started 10:00 and due 10:05 gives OK; a missing value
                                        // makes both lifted comparisons false, giving Not started.
                                        return new
                                            {
                                                ScanIntervalType = intervalType,
                                                LastStarted      = (lastStarted.HasValue && lastStarted.Value != DateTime.MinValue) ? (DateTimeOffset?)lastStarted.Value.ToLocalTime() : null,
                                                NextScanDue      = (nextScanDue.HasValue && nextScanDue.Value != DateTime.MinValue) ? (DateTimeOffset?)nextScanDue.Value.ToLocalTime() : null,
                                                Status = ( lastStarted > nextScanDue ) ? "In Progress" :
                                                         ( nextScanDue >= lastStarted ) ? "OK" :
                                                                                          "Not started"
                                            };
                                        } )
                                    .Where( x => x.NextScanDue.HasValue || x.LastStarted.HasValue )
                                    .OrderBy( x => x.ScanIntervalType )
                ,
                Data = device?.Data?.SelectMany( d =>
                    {
                        // Each value of a data entry becomes its own row sharing the entry's
                        // instruction id, update time and intervals, with the payload rendered
                        // using hex octet-string encoding and the ReturnErrorText option.
                        var viewModels = d.Value?.Select(v => new DeviceSnapshot.DataViewModel
                        {
                            ScanInstructionId = d.ScanInstructionId,
                            LastUpdated = !d.LastUpdated.Equals(DateTimeOffset.MinValue) ? (DateTimeOffset?)d.LastUpdated : null,
                            ScanIntervalType = d.ScanIntervalTypes,
                            Id = v?.Id,
                            DataType = v?.DataType,
                            Data = v?.ApplyEncoding(OctetStringEncoding.Hex, null, ScannedDataExtensions.ApplyEncodingErrorHandling.ReturnErrorText)
                        });

                        // An entry without a Value list still yields one row lacking Id, DataType
                        // and Data, so it stays visible.
                        if( viewModels == null ) {
                            viewModels = new[] { new DeviceSnapshot.DataViewModel
                            {
                                ScanInstructionId = d.ScanInstructionId,
                                LastUpdated = !d.LastUpdated.Equals(DateTimeOffset.MinValue) ? (DateTimeOffset?)d.LastUpdated : null,
                                ScanIntervalType = d.ScanIntervalTypes
                            } };
                        }

                        // All rows are flattened and sorted by value Id, or by instruction id
                        // where Id is null.
                        return viewModels;
                    }

                    ).OrderBy( x => x.Id ?? x.ScanInstructionId ).ToList(),
            };

            return result;
        }

        public static DeviceSnapshot ToDeviceSnapshot( this Device device, string sourceString )
        {
            // Builds the full snapshot, then records the given source on it.
            var result = device.ToDeviceSnapshot();
            result.Source = sourceString;
            return result;
        }
    }
}

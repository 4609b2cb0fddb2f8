/*
 * Serves two read-only Nancy GET routes over the device repository. The list route filters devices
 * by an optional "incomplete" query flag, sorts them by key and projects each into an anonymous
 * summary row. The detail route finds a single device by any of several identifiers, builds its
 * snapshot and flattens its scanned data into sorted DataViewModel rows. Both routes hand their
 * results to NegotiatedResponse from the base module, together with a view name and a page title.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using Nancy;

namespace IXMEBEX.Edge.Engine.WebInterface
{
    public class DeviceModule : BaseModule
    {
        public DeviceModule(DeviceRepository devices) : base()
        {
            Get["/devices"] = a =>
            {
                // If "incomplete" is absent or blank, every device passes. "false" keeps only
                // devices whose data entries all have a non-null Value. Any other value keeps
                // devices with at least one entry whose Value is null.
                var viewModel = devices.GetDevices()
                                        .Where(d => (bool)(string.IsNullOrWhiteSpace(Request.Query["incomplete"]) ||
                                                           (Request.Query["incomplete"] == "false" && d.Data?.All(x => x.Value != null)) ||
                                                           (Request.Query["incomplete"] != "false" && d.Data?.Any(x => x.Value == null))))
                                        .OrderBy(d => d.Key)
                                        .Select(d =>
                                        {
                                            // This is null for devices that are not NetworkDevice,
                                            // so the null-conditional chain leaves both Endpoint
                                            // and Address null for them.
                                            var nd = d as NetworkDevice;
                                            // ScanResultCount counts every data entry, while
                                            // DataResultCount counts only entries that hold a
                                            // value. Both fall back to 0 when Data is null.
                                            var deviceCollectionType = d.GetCollectionEngineType();
                                            return new
                                            {
                                                EngineType = deviceCollectionType,
                                                Key = d.Key,
                                                Endpoint = nd?.Endpoint,
                                                Address = nd?.Endpoint.Address,
                                                ServerId = d.ServerDeviceId,
                                                Thumbprint = d.Thumbprint,
                                                ShortenedThumbprint = TruncateThumbprint(d.Thumbprint),
                                                FriendlyName = (d is SnmpDevice snmpDevice) ? snmpDevice.DiscoveryInfo?.ToString(false) : ((d is WorkflowDevice workflowDevice) ? workflowDevice.Name : d.Key),
                                                CurrentStatus = d.DeviceState.State,
                                                ScanResultCount = d.Data?.Count() ?? 0,
                                                DataResultCount = d.Data?.Count(x => x.Value != null) ?? 0,
                                            };
                                        });

                return NegotiatedResponse(viewModel, "devices", "Fabrikam IXMEBEX - Devices");
            };

            Get["/devices/{id}"] = p =>
            {
                // The route parameter is compared as a string with the key, the server device id,
                // the thumbprint and, for network devices, the endpoint address text. The first
                // device in repository order that matches any of these wins.
                var id = p.id.ToString();
                var device = devices.GetDevices().FirstOrDefault(x => (bool)((x.Key == id) ||
                                                                     (x.ServerDeviceId == id) ||
                                                                     (x.Thumbprint == id) ||
                                                                     ((x as NetworkDevice) != null && (x as NetworkDevice).Endpoint.Address.ToString() == id)));

                if (device == null)
                {
                    // An unknown identifier ends the request here with 404, before a snapshot is
                    // built.
                    return ErrorResponse(HttpStatusCode.NotFound, "The specified device is not currently known.");
                }

                var snapshot = device.ToDeviceSnapshot();

                // Each data entry becomes one row per scanned value. Values are encoded with Hex
                // and the ReturnErrorText error option. A LastUpdated of DateTimeOffset.MinValue
                // is shown as null.
                var data = device.Data?.SelectMany(d => d.Value?.Select(v => new DataViewModel
                                                        {
                                                            ScanInstructionId = d.ScanInstructionId,
                                                            ScanIntervalType = d.ScanIntervalTypes,
                                                            LastUpdated = (d.LastUpdated != DateTimeOffset.MinValue ? (DateTimeOffset?)d.LastUpdated : null),
                                                            Id = v?.Id,
                                                            DataType = v?.DataType,
                                                            Data = v?.ApplyEncoding(OctetStringEncoding.Hex, null, ScannedDataExtensions.ApplyEncodingErrorHandling.ReturnErrorText)
                                                        })
                                        ?? new List<DataViewModel>
                                        {
                                            new DataViewModel
                                            {
                                                // An entry whose Value is null still gets one
                                                // placeholder row, so its instruction and timestamp
                                                // stay visible with empty Id, DataType and Data.
                                                ScanInstructionId = d.ScanInstructionId,
                                                ScanIntervalType = d.ScanIntervalTypes,
                                                LastUpdated = (d.LastUpdated != DateTimeOffset.MinValue ? (DateTimeOffset?)d.LastUpdated : null),
                                                Id = null,
                                                DataType = null,
                                                Data = null
                                            }
                                        })
                                        .OrderBy(x => x.Id ?? x.ScanInstructionId)
                                        .ToList();

                // These flags tell the view whether the snapshot has discovery info and an IP
                // address to show.
                var viewModel = new
                {
                    Data = data,
                    HasDiscoveryInfo = snapshot.DiscoveryInfo != null,
                    HasIpAddress = snapshot.IpAddress != null
                };

                return NegotiatedResponse(snapshot, viewModel, "device", $"Detail for {device?.Key}");
            };
        }

        /// <summary>
        /// Keeps the first and last four characters joined by an HTML ellipsis entity. For example,
        /// "0123456789AB" becomes "0123&amp;hellip;89AB". Null or values of eight characters or
        /// fewer come back unchanged.
        /// </summary>
        private string TruncateThumbprint(string thumbprint)
        {
            if ((thumbprint == null) || (thumbprint.Length <= 8))
            {
                return thumbprint;
            }
            return thumbprint.Substring(0, 4) + "&hellip;" + thumbprint.Substring(thumbprint.Length - 4);
        }

        /// <summary>
        /// One flattened row of the detail view. Id, DataType and Data are null on placeholder
        /// rows.
        /// </summary>
        protected class DataViewModel
        {
            public DataViewModel()
            {
            }

            public string ScanInstructionId { get; set; }
            public ScanIntervals ScanIntervalType { get; set; }
            public DateTimeOffset? LastUpdated { get; set; }
            public string Id { get; set; }
            public string DataType { get; set; }
            public object Data { get; set; }
        }
    }

}

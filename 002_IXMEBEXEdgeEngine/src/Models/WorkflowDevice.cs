/*
 * Device served by a workflow API server, identified by the server address and a numeric device
 * ID. The constructor builds Key with GetKey and derives Thumbprint from it through ToSHA256, so
 * the same server and device ID always give the same thumbprint. Name is read from the device's
 * Data entries rather than stored. GenericDiscoveryData reports one fixed version pair.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Scanning.Workflow;

namespace IXMEBEX.Edge.Engine.Models
{
    public class WorkflowDevice : Device
    {
        public const string DeviceNameJsonPath = "$.LocalDeviceInfoList[0].DeviceName";

        public WorkflowDevice(WorkflowApiClient server, string workflowSystemId, int workflowDeviceId)
        {
            // Key must be set first because Thumbprint is computed from it.
            Key = GetKey(server.Server, workflowDeviceId);
            Thumbprint = Key.ToSHA256();
            Server = server;
            WorkflowSystemId = workflowSystemId;
            WorkflowDeviceId = workflowDeviceId;
        }

        public static string GetKey(Uri uri, int deviceId)
        {
            var sb = new StringBuilder();

            sb.Append(uri.Host);

            if (!uri.IsDefaultPort)
            {
                sb.Append(".").Append(uri.Port);
            }

            // Each run of characters outside letters, digits, dash and underscore becomes a single
            // dot.
            var path = Regex.Replace(uri.AbsolutePath.Trim('/'), @"[^a-zA-Z0-9\-_]+", ".");

            if (path.Length > 0)
            {
                sb.Append(".").Append(path);
            }

            sb.Append(".").Append(deviceId);

            return sb.ToString();
        }

        public override string Key { get; }

        public int WorkflowDeviceId { get; }

        public string WorkflowSystemId { get; }

        public WorkflowApiClient Server { get; }

        /// <summary>
        /// Searches the values of all non-null Data entries for the item whose Id equals
        /// DeviceNameJsonPath, and returns null when Data or a match is missing.
        /// </summary>
        public override string Name => this.Data?
            .Where(x => x?.Value != null)
            .SelectMany(x => x.Value)
            .FirstOrDefault(x => x.Id == DeviceNameJsonPath)?.Data?.ToString();

        public override bool AlwaysUseMdfExact => true;

        public override IEnumerable<KeyValuePair<string, string>> GenericDiscoveryData
        {
            get
            {
                yield return new KeyValuePair<string, string>("workflow;version", "7.x");
            }
        }
    }
}

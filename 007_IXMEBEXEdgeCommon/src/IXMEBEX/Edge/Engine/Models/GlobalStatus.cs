/*
 * Holds a snapshot of overall status values: activation, connection, discovery progress, installed
 * software, network and server details. It is serializable with Newtonsoft.Json and has value
 * equality. Equals(object) accepts only the exact same runtime type and then calls the typed
 * Equals, which compares every property pair.
 */
using System;
using System.Collections.Generic;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Engine.Models
{
    public class GlobalStatus : IEquatable<GlobalStatus>
    {
        public string Activation { get; set; }

        public bool BackgroundTasksStarted { get; set; }

        public string Connection { get; set; }

        /// <summary>
        /// Left out of JSON output but still compared in Equals, so two instances can serialize the
        /// same and still be unequal.
        /// </summary>
        [JsonIgnore]
        public DiscoveryStats DiscoveryCurrentStats { get; set; }

        public IEnumerable<string> DiscoveryIncludedEndpoints { get; set; }

        public IEnumerable<string> DiscoveryExcludedEndpoints { get; set; }

        public DateTimeOffset? DiscoveryLastCompleted { get; set; }

        public string DiscoveryLastRuntime { get; set; }

        public DateTimeOffset? DiscoveryNextStart { get; set; }

        public IEnumerable<ManagedSoftware> InstalledManagedSoftware { get; set; }

        public IxmebexNetworkInfo NetworkInfo { get; set; }

        public Uri ServerConfigUrl { get; set; }

        public IxmebexHubServerUri ServerUrl { get; set; }

        public string ServerVersion { get; set; }

        public int? WebUiPort { get; set; }

        public bool Equals(GlobalStatus other)
        {
            if (other == null)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            // object.Equals treats two nulls as equal and a single null as unequal. For the
            // IEnumerable properties it uses the runtime type's Equals, which for arrays and
            // List<T> is reference identity, so separate lists with equal contents do not compare
            // equal.
            return string.Equals(Activation, other.Activation)
                   && BackgroundTasksStarted.Equals(other.BackgroundTasksStarted)
                   && Equals(Connection, other.Connection)
                   && Equals(DiscoveryCurrentStats, other.DiscoveryCurrentStats)
                   && Equals(DiscoveryIncludedEndpoints, other.DiscoveryIncludedEndpoints)
                   && Equals(DiscoveryExcludedEndpoints, other.DiscoveryExcludedEndpoints)
                   && Equals(DiscoveryLastCompleted, other.DiscoveryLastCompleted)
                   && Equals(DiscoveryLastRuntime, other.DiscoveryLastRuntime)
                   && Equals(DiscoveryNextStart, other.DiscoveryNextStart)
                   && Equals(InstalledManagedSoftware, other.InstalledManagedSoftware)
                   && Equals(NetworkInfo, other.NetworkInfo)
                   && Equals(ServerConfigUrl, other.ServerConfigUrl)
                   && Equals(ServerUrl, other.ServerUrl)
                   && Equals(ServerVersion, other.ServerVersion)
                   && WebUiPort.Equals(other.WebUiPort);
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            // Requiring the exact type means a subclass instance never equals a base instance,
            // even with identical properties.
            if (obj.GetType() != GetType())
                return false;

            return Equals((GlobalStatus)obj);
        }

        public override string ToString()
        {
            // Only Connection and Activation appear; null values join as empty text.
            return "Connection: " + Connection + "; Activation: " + Activation;
        }
    }
}

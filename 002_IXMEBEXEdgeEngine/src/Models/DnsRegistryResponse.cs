/*
 * Holds a registry reply: an acknowledgement flag, URL lists, numbered errors and actions, a pin
 * and an update URL. Equals compares every field by value, and ToString builds a log-friendly
 * summary that leaves out empty parts.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Engine.Models
{
    public class DnsRegistryResponse : IEquatable<DnsRegistryResponse>
    {
        public DnsRegistryResponse() { }
        public bool Ack { get; set; }
        /// <summary>
        /// The collections start empty, so Equals and ToString can read Count and enumerate them
        /// without null checks unless a caller assigns null.
        /// </summary>
        public List<string> ActivateUrls { get; set; } = new List<string>();
        public Dictionary<int, string> Errors { get; set; } = new Dictionary<int, string>();
        public List<string> HubUrls { get; set; } = new List<string>();
        public Dictionary<int, string> Actions { get; set; } = new Dictionary<int, string>();
        public string Pin { get; set; }
        public string UpdateUrl { get; set; }

        public bool Equals(DnsRegistryResponse other)
        {
            if (other is null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // URL lists and Actions must match in enumeration order, but Errors are sorted by key
            // on both sides first, so {2:b,1:a} equals {1:a,2:b}.
            return Ack.Equals(other.Ack) &&
                   ActivateUrls.SequenceEqual(other.ActivateUrls) &&
                   GetErrorSequence(Errors).SequenceEqual(GetErrorSequence(other.Errors)) &&
                   HubUrls.SequenceEqual(other.HubUrls) &&
                   String.Equals(Pin, other.Pin) &&
                   String.Equals(UpdateUrl, other.UpdateUrl) &&
                   Actions.SequenceEqual(other.Actions);
        }

        /// <summary>
        /// Each non-empty part goes on its own line; for example, Ack true with HubUrls [a,b] and
        /// nothing else gives "Ack[True];", then a newline and "HubUrls[a,b];".
        /// </summary>
        public override string ToString()
            => $"Ack[{Ack}];" +
                (ActivateUrls.Count > 0 ? $"{Environment.NewLine}ActivateUrls[{String.Join(",", ActivateUrls)}];" : String.Empty) +
                (Errors.Count > 0 ? $"{Environment.NewLine}Errors[{String.Join(",", GetErrorSequence(Errors).Select(x => $"({x.Key},{x.Value})"))}];" : String.Empty) +
                (HubUrls.Count > 0 ? $"{Environment.NewLine}HubUrls[{String.Join(",", HubUrls)}];" : String.Empty) +
                (!String.IsNullOrEmpty(Pin) ? $"{Environment.NewLine}Pin[{Pin}];" : String.Empty) +
                (!String.IsNullOrEmpty(UpdateUrl) ? $"{Environment.NewLine}UpdateUrl[{UpdateUrl}];" : String.Empty) +
                (Actions.Count > 0 ? $"{Environment.NewLine}Actions[{String.Join(",", Actions.Select(x => $"({x.Key},{x.Value})"))}];" : String.Empty);

        private IOrderedEnumerable<KeyValuePair<int, string>> GetErrorSequence(Dictionary<int, string> errors) => errors.OrderBy(x => x.Key);
    }
}

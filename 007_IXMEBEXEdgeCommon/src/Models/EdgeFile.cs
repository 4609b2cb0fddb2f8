/*
 * File bytes on top of EdgeFileMetadata; Order 100 makes Newtonsoft write Contents after the
 * metadata properties.
 */
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Common.Models
{
    public abstract class EdgeFile : EdgeFileMetadata
    {
        [JsonProperty(Order = 100)]
        public byte[] Contents { get; set; }
    }
}

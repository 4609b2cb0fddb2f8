/*
 * JSON model of a Url and its Created time, serialized as ISO 8601 text by IsoDateTimeConverter.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
    public class LabelMappingIndexFile
    {
        [JsonConverter(typeof(IsoDateTimeConverter))]
        public DateTime Created { get; set; }
        public string Url { get; set; }
    }
}

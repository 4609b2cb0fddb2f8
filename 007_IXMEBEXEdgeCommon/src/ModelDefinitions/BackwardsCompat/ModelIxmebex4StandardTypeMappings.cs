/*
 * Stores standard type mappings in JSON under the LnseMapping key, while code that uses the base
 * MappingEntries property reads and writes that same dictionary.
 */
using System;
using System.Collections.Generic;
using IXMEBEX.Edge.Common.ModelDefinitions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace IXMEBEX.Edge.Common.ModelDefinitions.BackwardsCompat
{
    public class ModelIxmebex4StandardTypeMappings : ModelStandardTypeMappings
    {
        public Dictionary<string, string> LnseMapping { get; set; }

        /// <summary>
        /// Ignored in JSON so the shared dictionary is not written a second time under this name.
        /// </summary>
        [JsonIgnore]
        public override Dictionary<string, string> MappingEntries {
            get { return LnseMapping; }
            set { LnseMapping = value; }
        }

        public ModelIxmebex4StandardTypeMappings(Guid modelId, Dictionary<string, string> mappingEntries) : base(modelId, mappingEntries) {
        }
    }
}

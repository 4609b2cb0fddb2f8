/*
 * Holds one model's GUID with its string-to-string mapping dictionary, and gives it value equality
 * and a readable text form. Equality needs the same ModelId and either the same dictionary object
 * or entries that match pair by pair in enumeration order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
    /// <summary>
    /// Represents a collection of StandardTypeMapping entries for a specific model ID.
    /// </summary>
    public class ModelStandardTypeMappings : IModelStandardTypeMappings
    {
        public ModelStandardTypeMappings(Guid modelId, Dictionary<string, string> mappingEntries)
        {
            ModelId = modelId;
            MappingEntries = mappingEntries;
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // An instance of a derived type never equals a base instance, even with identical
            // data.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            var other = obj as ModelStandardTypeMappings;
            return other != null && Equals(other);
        }

        protected bool Equals(ModelStandardTypeMappings other)
        {
            return ModelId == other.ModelId &&
                   (ReferenceEquals(MappingEntries, other.MappingEntries) ||
                    MappingEntries?.SequenceEqual(other.MappingEntries) == true);
        }

        public override int GetHashCode()
        {
            // The multiplication by 397 is allowed to wrap on overflow instead of throwing in a
            // checked build.
            unchecked
            {
                return (ModelId.GetHashCode() * 397) ^ (MappingEntries != null ? MappingEntries.GetHashCode() : 0);
            }
        }

        public override string ToString()
        {
            var result = $"ModelId[{ModelId}], LegacyMapping[";
            var mappingEntries = MappingEntries;
            if (mappingEntries != null)
            {
                // Each KeyValuePair prints as [key, value] after a newline and tab, so one entry
                // a→b gives ModelId[...], LegacyMapping[ then a new line with a tab and [a, b]].
                // Null entries give an empty LegacyMapping[].
                result = mappingEntries
                    .Aggregate(result, 
                        (current, labelMapping) => current + $"\n\t{labelMapping}");
            }
            result += "]";
            return result;
        }

        public Guid ModelId { get; set; }

        public virtual Dictionary<string, string> MappingEntries { get; set; }
    }
}

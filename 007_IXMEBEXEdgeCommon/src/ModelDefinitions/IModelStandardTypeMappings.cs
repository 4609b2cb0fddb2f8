using System;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
    public interface IModelStandardTypeMappings
    {
        Guid ModelId { get; }
        Dictionary<string, string> MappingEntries { get; }
    }
}

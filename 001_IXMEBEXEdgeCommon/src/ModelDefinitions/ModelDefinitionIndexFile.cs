/*
 * Root of a model definition index: a base URL plus the list of definition entries.
 */
using System.Collections.Generic;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.ModelDefinitions;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
	public class ModelDefinitionIndexFile
	{
		public string BaseUrl { get; set; }
		public List<ModelDefinitionIndexEntry> Definitions { get; set; }
	}
}

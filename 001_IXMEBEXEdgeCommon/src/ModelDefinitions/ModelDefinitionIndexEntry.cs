/*
 * Describes one entry of a model definition index: its id, name, two URLs and the match
 * instructions attached to it. ToString prints "Name (Id)".
 */
using System.Collections.Generic;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.ModelDefinitions;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
	public class ModelDefinitionIndexEntry
	{
		public string Id { get; set; }
		public string Name { get; set; }
		public string SourceUrl { get; set; }
		public string Url { get; set; }

		public override string ToString()
		{
			return Name + " (" + Id + ")";
		}
		public List<MatchInstruction> Matches = new List<MatchInstruction>();
	}
}

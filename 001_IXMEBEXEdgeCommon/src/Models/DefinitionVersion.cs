/*
 * Pairs a build identifier with the compiler assembly's version string.
 */
namespace IXMEBEX.Edge.Common.Models
{
	public class DefinitionVersion
	{
		public string BuildVersion { get; set; }
		public string CompilerVersion { get; set; }
	}
}

/*
 * Adds a PulseFileType value to an EdgeFile's contents and metadata.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class EdgeAdhocScanFile : EdgeFile
    {
        public PulseFileType AdhocScanFileType { get; set; }
    }
}

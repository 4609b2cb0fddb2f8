/*
 * Holds a pin, a server URL and an optional ReleaseChannel returned together.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class ExtractMetadataResult
    {
        public string Pin { get; set; }
        public string ServerUrl { get; set; }
        public ReleaseChannel? ReleaseChannel { get; set; }
    }
}

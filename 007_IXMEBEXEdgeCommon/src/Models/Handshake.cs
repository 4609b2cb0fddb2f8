/*
 * Groups a handshake's string fields with host, status and feature objects into one object with no
 * logic.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class Handshake
    {
        public string Version { get; set; }
        public string ConnectionId { get; set; }
        public string CurrentTime { get; set; }
        public string EdgeId { get; set; }
        public string Pin { get; set; }
        public IxmebexHostInfo HostInfo { get; set; }
        public HpJamcStatus JamcStatus { get; set; }
        public EdgeFeatures EdgeFeatures { get; set; }
    }
}

/*
 * Pairs a hub URL with the source it came from.
 */
namespace IXMEBEX.Edge.Engine.Models
{
    public class IxmebexHubUrl
    {
        public IxmebexHubUrl()
        {
        }

        public string Url { get; set; }

        public IxmebexHubUrlSource Source { get; set; }
    }
}

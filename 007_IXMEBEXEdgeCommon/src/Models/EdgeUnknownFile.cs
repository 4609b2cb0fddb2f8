/*
 * Concrete EdgeFile that adds no members to the abstract base.
 */
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Common.Models
{
    public class EdgeUnknownFile : EdgeFile
    {
    }
}

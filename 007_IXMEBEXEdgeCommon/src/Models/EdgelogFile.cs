/*
 * Another concrete EdgeFile that adds no members of its own.
 */
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Common.Models
{
    public class EdgeLogFile : EdgeFile
    {
    }
}

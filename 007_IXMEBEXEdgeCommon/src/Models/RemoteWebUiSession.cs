/*
 * A BeamSession subclass that adds no members of its own.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class RemoteWebUiSession : BeamSession
    {
        
    }
}

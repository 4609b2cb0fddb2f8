/*
 * Empty request type with no data; its type alone is the message.
 */
namespace IXMEBEX.Edge.Engine.Models
{
    public class FileListRequest
    {
        public FileListRequest()
        {
        }
    }
}

/*
 * A file request whose content is supplied in memory as bytes.
 */
namespace IXMEBEX.Edge.Engine.Models
{
    public class MemoryFileRequest : FileRequest
    {
        public MemoryFileRequest()
        {
        }

        public byte[] FileBytes { get; set; }
    }
}

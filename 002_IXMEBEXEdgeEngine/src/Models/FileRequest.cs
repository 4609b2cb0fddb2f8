/*
 * Describes a file request by name, file type, server id and free-form context.
 */
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Models
{
    public class FileRequest
    {
        public FileRequest()
        {
        }

        public string FileName { get; set; }

        public PulseFileType FileType { get; set; }

        public string ServerIxmebexId { get; set; }

        public string Context { get; set; }
    }
}

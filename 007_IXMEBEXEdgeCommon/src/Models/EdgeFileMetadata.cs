/*
 * Describes a file without its contents: name, size as a long, three nullable timestamps and a
 * host id string.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class EdgeFileMetadata
    {
        public string FileName { get; set; }
        public long Size { get; set; }
        public DateTimeOffset? CreatedDate { get; set; }
        public DateTimeOffset? ModifiedDate { get; set; }
        public DateTimeOffset? UploadDate { get; set; }
        public string HostIxmebexId { get; set; }
    }
}

/*
 * Reports progress as a count out of a total, with a message and the target file path.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class CompileProgress
    {
        public int CurrentCount { get; set; }

        public string Message { get; set; }

        public int TotalCount { get; set; }

        public string TargetFilePath { get; set; }
    }
}

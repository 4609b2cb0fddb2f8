/*
 * Holds an exit code with standard error and standard output text from a run.
 */
namespace IXMEBEX.Edge.Engine.Models
{
    public class ExecResult
    {
        public ExecResult()
        {
        }

        public int ExitCode { get; set; }

        public string StandardError { get; set; }

        public string StandardOutput { get; set; }
    }
}

namespace IXMEBEX.Edge.Common.Models
{
    /// <summary>
    /// POCO that describes the result of attempted execution of a Process. It stores the standard process attributes:
    /// ExitCode, Output and Error. It would be used in scenarios where we want to log the Process result (eg: during an uninstall).
    /// </summary>
    public class UninstallProcessResult
    {
        public int ProcessExitCode { get; set; }

        /// <summary>
        /// Captured standard output (std out) of the Process at the time of exit
        /// </summary>
        public string ProcessOutput { get; set; }

        /// <summary>
        /// Captured error output (std error) of the Process at the time of exit
        /// </summary>
        public string ProcessErrorOutput { get; set; }
    }
}

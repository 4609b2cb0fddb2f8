namespace IXMEBEX.Edge.Common.Models
{
    /// <summary>
    /// ScanStatistics is a POCO that contains data pertaining to various numbers of scans that have run. It is used for the logging of
    /// various health statistics for a management engine.
    /// </summary>
    public class ScanStatistics
    {
        public int MaxScansInProgress { get; set; }
        public int MaxScansInProgressLegacy { get; set; }
        public int TotalScansCount { get; set; }
        public int PrivilixIxmebexScanCount { get; set; }
        public int OnsiteScanCount { get; set; }
        public int LegacyIxmebexScanCount { get; set; }

        public ScanStatistics()
        {
        }
    }
}

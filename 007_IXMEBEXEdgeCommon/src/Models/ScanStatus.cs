/*
 * Snapshot of a scan schedule. It turns the due and start times into nullable local offsets and
 * derives a ScanState from them.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public struct ScanStatus
    {
        public enum ScanState
        {
            NotStarted,
            InProgress,
            Idle,
            Due,
            Overdue
        }

        /// <summary>
        /// : this() zeroes every field first, so the struct's auto-properties can be assigned.
        /// </summary>
        public ScanStatus(ScanIntervals scanIntervalType, DateTime nextScanDue, DateTime lastStarted) : this()
        {
            var timeUntilDueSeconds = nextScanDue.Subtract(DateTime.UtcNow).TotalSeconds;

            ScanIntervalType = scanIntervalType;
            NextScanDue = nextScanDue == default(DateTime) ? (DateTimeOffset?)null : new DateTimeOffset(nextScanDue.ToLocalTime());
            LastStarted = lastStarted == default(DateTime) ? (DateTimeOffset?)null : new DateTimeOffset(lastStarted.ToLocalTime());
            // Checks run in order. A start after the due time means InProgress, then an unset
            // start means NotStarted, then 60 or more seconds past due against UtcNow is Overdue,
            // any lesser lateness is Due, and otherwise the state is Idle. For example, 30 seconds
            // past due gives Due.
            Status = lastStarted > nextScanDue ? ScanState.InProgress :
                     lastStarted == default(DateTime) ? ScanState.NotStarted :
                     timeUntilDueSeconds <= -60 ? ScanState.Overdue :
                     timeUntilDueSeconds <= 0 ? ScanState.Due :
                     ScanState.Idle;
        }

        public ScanIntervals ScanIntervalType { get; set; }
        public DateTimeOffset? NextScanDue { get; set; }
        public DateTimeOffset? LastStarted { get; set; }
        public ScanState Status { get; set; }

        public override string ToString()
        {
            return $"{ScanIntervalType} {Status} (next={NextScanDue:o}, last={LastStarted:o})";
        }
    }
}

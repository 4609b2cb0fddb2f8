/*
 * The scan configuration the hub sends (UpdateConfig): ranges, workflow endpoints and intervals.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public interface IScanIntervalTimes
    {
        TimeSpan ErrorCodeInterval { get; }
        TimeSpan SupplyInterval { get; }
        TimeSpan MeterInterval { get; }
        TimeSpan AttributeInterval { get; }
        TimeSpan LegacyInterval { get; }
        TimeSpan OnsiteInterval { get; }
    }

    public class ScanConfig : IScanIntervalTimes
    {
        public ScanRange ScanRange { get; set; }
        public Endpoints<string> ExcludeRange { get; set; }
        public Endpoints<WorkflowEndpoint> WorkflowEndpoints { get; set; }

        public TimeSpan ErrorCodeInterval { get; set; } = TimeSpan.FromHours(1);
        public TimeSpan SupplyInterval { get; set; } = TimeSpan.FromHours(12);
        public TimeSpan MeterInterval { get; set; } = TimeSpan.FromHours(12);
        public TimeSpan AttributeInterval { get; set; } = TimeSpan.FromHours(12);
        public TimeSpan LegacyInterval { get; set; } = TimeSpan.FromHours(1);
        public TimeSpan OnsiteInterval { get; set; } = TimeSpan.FromHours(24);

        public string ToCensoredDisplaySummary() =>
            $"Scan range: {ScanRange}{Environment.NewLine}Exclude range: {ExcludeRange}{Environment.NewLine}" +
            $"Workflow endpoints: {WorkflowEndpoints?.Hosts?.Length ?? 0} (interval {WorkflowEndpoints?.Interval}){Environment.NewLine}" +
            $"Intervals: errors {ErrorCodeInterval}, supplies {SupplyInterval}, meters {MeterInterval}, attributes {AttributeInterval}, legacy {LegacyInterval}, onsite {OnsiteInterval}";
    }
}

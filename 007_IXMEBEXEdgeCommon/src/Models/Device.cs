/*
 * Base for every scannable device. It owns the device's datapoints and a ScanTimeTracker that
 * records, per scan interval, when scans were last started and when each is next due. The expected
 * cycle is SetData, then GetIntervalsDue to pick work, MarkScanStarted when a scan begins and
 * MarkScanCompleted to schedule the next one. GetIntervalsStalled checks the recorded start times
 * against a cutoff. All scheduling state lives in the tracker, which SetData replaces.
 */
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Scanning;
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Models
{
    public abstract class Device
    {
        private ScanTimeTracker _scanTimes = new ScanTimeTracker();

        public string ServerDeviceId { get; set; }

        /// <summary>
        /// Only the Connected state allows scans; otherwise the due and stalled queries return
        /// None, while the tracker keeps its times.
        /// </summary>
        public bool Scannable => DeviceState.State == DeviceStatus.Connected;

        public abstract string Key { get; }

        public abstract string Name { get; }

        public virtual bool AlwaysUseMdfExact => false;

        public virtual IEnumerable<KeyValuePair<string, string>> GenericDiscoveryData { get; }

        public DeviceState DeviceState { get; set; } = new DeviceState { State = DeviceStatus.Connected };

        public virtual string Thumbprint { get; set; }

        public virtual DateTime ThumbprintTimestamp { get; set; } = DateTime.MinValue;

        public IEnumerable<DeviceDatapoint> Data { get; private set; }

        public void SetData(IEnumerable<DeviceDatapoint> data)
        {
            Data = data;
            // A new tracker drops all earlier timing, and every interval used by the new data is
            // marked due now, so it is picked up on the next check.
            _scanTimes = new ScanTimeTracker();
            _scanTimes.SetNext(data.GetAllIntervals(), DateTime.UtcNow);
        }

        public void MarkScanRequired(ScanIntervals scanIntervals)
        {
            MarkScanRequired(scanIntervals, DateTime.UtcNow);
        }

        public void MarkScanRequired(ScanIntervals scanIntervals, DateTime value)
        {
            _scanTimes.SetNext(scanIntervals, value);
        }

        public void MarkScanStarted(ScanIntervals scanIntervals)
        {
            _scanTimes.SetLast(scanIntervals, DateTime.UtcNow);
        }

        public void MarkScanStarted(ScanIntervals scanIntervals, DateTime time)
        {
            _scanTimes.SetLast(scanIntervals, time);
        }

        public void MarkScanCompleted(ScanIntervals scanIntervals, ScanConfig config)
        {
            _scanTimes.SetNext(scanIntervals, DateTime.UtcNow, config);
        }

        public void MarkScanCompleted(ScanIntervals scanIntervals, TimeSpan time)
        {
            // Schedules the next scan at now plus time, so 5.Minutes() makes the interval due five
            // minutes after completion.
            _scanTimes.SetNext(scanIntervals, DateTime.UtcNow.Add(time));
        }

        public void MarkScanCompleted(ScanIntervals scanIntervals, DateTime time)
        {
            _scanTimes.SetNext(scanIntervals, time);
        }

        public ScanIntervals GetIntervalsDue(DateTime dueAsOf)
        {
            if (!Scannable) return ScanIntervals.None;
            return _scanTimes.GetDue(dueAsOf).Combine();
        }

        public ScanIntervals GetIntervalsStalled(DateTime maxLastStartedTime)
        {
            if (!Scannable) return ScanIntervals.None;
            return _scanTimes.GetStalled(maxLastStartedTime).Combine();
        }

        public IEnumerable<DeviceDatapoint> GetDatapoints(ScanIntervals scanIntervals)
        {
            // Data is null until SetData is called, and Where then throws ArgumentNullException; a
            // datapoint matches when it shares any interval flag with scanIntervals.
            return Data.Where(x => x.ScanIntervalTypes.HasAnyFlag(scanIntervals));
        }

        public IEnumerable<ScanStatus> GetScanStatus()
        {
            return _scanTimes.GetStatus();
        }

        /// <summary>
        /// Updates the next scan times.
        /// </summary>
        /// <param name="oldConfig">The old config.</param>
        /// <param name="newConfig">The new config.</param>
        public void UpdateNextScanTimes(ScanConfig oldConfig, ScanConfig newConfig)
        {
            _scanTimes.AdjustNext(oldConfig, newConfig);
        }
    }
}

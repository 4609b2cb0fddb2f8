/*
 * Tracks, for six kinds of scan, when each is next scheduled and when it last started, and answers
 * which kinds are due, which look stalled and what the current schedule is. Each kind has a Next
 * and a Last field, where default(DateTime) means unset. SetNext, SetLast and AdjustNext change
 * these fields, with kinds selected by ScanIntervals flags, and the Get methods read them. A kind
 * becomes due once Next is reached while Last is still earlier than Next; SetLast clears due, and
 * a new Next later than Last clears stalled. Every enumeration yields kinds in the same fixed
 * order.
 */
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using System;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class ScanTimeTracker
    {
        /// <summary>
        /// Field pairs map to flags as error to Actinic, supply to StandardFull, meter to Standard,
        /// attribute to ObjectScan, legacy to LegacyMFDMonitoring and onsite to OnsiteScan;
        /// default(DateTime) marks a time never set.
        /// </summary>
        private DateTime _meterNext, _meterLast;
        private DateTime _supplyNext, _supplyLast;
        private DateTime _errorNext, _errorLast;
        private DateTime _attributeNext, _attributeLast;
        private DateTime _onsiteNext, _onsiteLast;
        private DateTime _legacyNext, _legacyLast;
        /// <summary>
        /// A kind counts as present if either of its times was ever set; the Get methods skip kinds
        /// that are not present.
        /// </summary>
        private bool HasMeters => _meterNext != default(DateTime) || _meterLast != default(DateTime);
        private bool HasSupplies => _supplyNext != default(DateTime) || _supplyLast != default(DateTime);
        private bool HasErrors => _errorNext != default(DateTime) || _errorLast != default(DateTime);
        private bool HasAttributes => _attributeNext != default(DateTime) || _attributeLast != default(DateTime);
        private bool HasOnsite => _onsiteNext != default(DateTime) || _onsiteLast != default(DateTime);
        private bool HasLegacy => _legacyNext != default(DateTime) || _legacyLast != default(DateTime);

        /// <summary>
        /// Schedules every kind whose flag HasAnyFlag finds in intervals at baseTime plus that
        /// kind's own interval from times. For example, baseTime 10:00 with a 15 minute
        /// MeterInterval sets the Standard Next to 10:15. Kinds not selected keep their current
        /// Next.
        /// </summary>
        public void SetNext(ScanIntervals intervals, DateTime baseTime, IScanIntervalTimes times)
        {
            if (intervals.HasAnyFlag(ScanIntervals.Actinic)) _errorNext = baseTime.Add(times.ErrorCodeInterval);
            if (intervals.HasAnyFlag(ScanIntervals.StandardFull)) _supplyNext = baseTime.Add(times.SupplyInterval);
            if (intervals.HasAnyFlag(ScanIntervals.Standard)) _meterNext = baseTime.Add(times.MeterInterval);
            if (intervals.HasAnyFlag(ScanIntervals.ObjectScan)) _attributeNext = baseTime.Add(times.AttributeInterval);
            if (intervals.HasAnyFlag(ScanIntervals.LegacyMFDMonitoring)) _legacyNext = baseTime.Add(times.LegacyInterval);
            if (intervals.HasAnyFlag(ScanIntervals.OnsiteScan)) _onsiteNext = baseTime.Add(times.OnsiteInterval);
        }
        /// <summary>
        /// Sets the same absolute Next for every selected kind, without adding any interval.
        /// </summary>
        public void SetNext(ScanIntervals intervals, DateTime value)
        {
            if (intervals.HasAnyFlag(ScanIntervals.Actinic)) _errorNext = value;
            if (intervals.HasAnyFlag(ScanIntervals.StandardFull)) _supplyNext = value;
            if (intervals.HasAnyFlag(ScanIntervals.Standard)) _meterNext = value;
            if (intervals.HasAnyFlag(ScanIntervals.ObjectScan)) _attributeNext = value;
            if (intervals.HasAnyFlag(ScanIntervals.LegacyMFDMonitoring)) _legacyNext = value;
            if (intervals.HasAnyFlag(ScanIntervals.OnsiteScan)) _onsiteNext = value;
        }
        /// <summary>
        /// Records the start time of the selected kinds; a Last at or after Next takes the kind out
        /// of GetDue and makes it a candidate for GetStalled.
        /// </summary>
        public void SetLast(ScanIntervals intervals, DateTime value)
        {
            if (intervals.HasAnyFlag(ScanIntervals.Actinic)) _errorLast = value;
            if (intervals.HasAnyFlag(ScanIntervals.StandardFull)) _supplyLast = value;
            if (intervals.HasAnyFlag(ScanIntervals.Standard)) _meterLast = value;
            if (intervals.HasAnyFlag(ScanIntervals.ObjectScan)) _attributeLast = value;
            if (intervals.HasAnyFlag(ScanIntervals.LegacyMFDMonitoring)) _legacyLast = value;
            if (intervals.HasAnyFlag(ScanIntervals.OnsiteScan)) _onsiteLast = value;
        }

        /// <summary>
        /// A kind is due when it has a Next, has not started since that Next (Last &lt; Next), and
        /// Next is at or before dueAsOf. Example: Next 10:00, Last 09:00 and dueAsOf 10:05 yield
        /// the kind, but after SetLast(kind, 10:05) it is no longer due. The iterator is lazy, so
        /// fields are read as the caller enumerates.
        /// </summary>
        public IEnumerable<ScanIntervals> GetDue(DateTime dueAsOf)
        {
            if (_errorNext != default(DateTime) && _errorLast < _errorNext && _errorNext <= dueAsOf) yield return ScanIntervals.Actinic;
            if (_supplyNext != default(DateTime) && _supplyLast < _supplyNext && _supplyNext <= dueAsOf) yield return ScanIntervals.StandardFull;
            if (_meterNext != default(DateTime) && _meterLast < _meterNext && _meterNext <= dueAsOf) yield return ScanIntervals.Standard;
            if (_attributeNext != default(DateTime) && _attributeLast < _attributeNext && _attributeNext <= dueAsOf) yield return ScanIntervals.ObjectScan;
            if (_legacyNext != default(DateTime) && _legacyLast < _legacyNext && _legacyNext <= dueAsOf) yield return ScanIntervals.LegacyMFDMonitoring;
            if (_onsiteNext != default(DateTime) && _onsiteLast < _onsiteNext && _onsiteNext <= dueAsOf) yield return ScanIntervals.OnsiteScan;
        }
        /// <summary>
        /// A kind is stalled when it started at or after its Next, no newer Next has been set, and
        /// that start is at or before maxLastStartedTime. Example: Next 10:00, Last 10:05 and
        /// maxLastStartedTime 10:30 yield the kind. With maxLastStartedTime 10:00 it is not
        /// yielded, and a SetNext to 11:00 also clears it.
        /// </summary>
        public IEnumerable<ScanIntervals> GetStalled(DateTime maxLastStartedTime)
        {
            if (_errorNext != default(DateTime) && _errorLast >= _errorNext && _errorLast <= maxLastStartedTime) yield return ScanIntervals.Actinic;
            if (_supplyNext != default(DateTime) && _supplyLast >= _supplyNext && _supplyLast <= maxLastStartedTime) yield return ScanIntervals.StandardFull;
            if (_meterNext != default(DateTime) && _meterLast >= _meterNext && _meterLast <= maxLastStartedTime) yield return ScanIntervals.Standard;
            if (_attributeNext != default(DateTime) && _attributeLast >= _attributeNext && _attributeLast <= maxLastStartedTime) yield return ScanIntervals.ObjectScan;
            if (_legacyNext != default(DateTime) && _legacyLast >= _legacyNext && _legacyLast <= maxLastStartedTime) yield return ScanIntervals.LegacyMFDMonitoring;
            if (_onsiteNext != default(DateTime) && _onsiteLast >= _onsiteNext && _onsiteLast <= maxLastStartedTime) yield return ScanIntervals.OnsiteScan;
        }


        /// <summary>
        /// Moves each set Next by the change in its interval, so the schedule keeps its original
        /// base time: Next 10:15 with MeterInterval going from 15 to 5 minutes becomes 10:05. Unset
        /// Next values stay unset, and Last values are left alone.
        /// </summary>
        public void AdjustNext(IScanIntervalTimes oldIntervals, IScanIntervalTimes newIntervals)
        {
            if (_errorNext != default(DateTime)) _errorNext = _errorNext.Add(newIntervals.ErrorCodeInterval.Subtract(oldIntervals.ErrorCodeInterval));
            if (_supplyNext != default(DateTime)) _supplyNext = _supplyNext.Add(newIntervals.SupplyInterval.Subtract(oldIntervals.SupplyInterval));
            if (_meterNext != default(DateTime)) _meterNext = _meterNext.Add(newIntervals.MeterInterval.Subtract(oldIntervals.MeterInterval));
            if (_attributeNext != default(DateTime)) _attributeNext = _attributeNext.Add(newIntervals.AttributeInterval.Subtract(oldIntervals.AttributeInterval));
            if (_legacyNext != default(DateTime)) _legacyNext = _legacyNext.Add(newIntervals.LegacyInterval.Subtract(oldIntervals.LegacyInterval));
            if (_onsiteNext != default(DateTime)) _onsiteNext = _onsiteNext.Add(newIntervals.OnsiteInterval.Subtract(oldIntervals.OnsiteInterval));
        }

        /// <summary>
        /// Turns the unset marker into null for reporting.
        /// </summary>
        private DateTime? ToNullable(DateTime value) => (value != default(DateTime) ? (DateTime?)value : null);

        /// <summary>
        /// Last start time for each present kind, null if the kind was only scheduled.
        /// </summary>
        public IEnumerable<KeyValuePair<ScanIntervals, DateTime?>> GetLast()
        {
            if (HasErrors) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.Actinic, ToNullable(_errorLast));
            if (HasSupplies) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.StandardFull, ToNullable(_supplyLast));
            if (HasMeters) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.Standard, ToNullable(_meterLast));
            if (HasAttributes) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.ObjectScan, ToNullable(_attributeLast));
            if (HasLegacy) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.LegacyMFDMonitoring, ToNullable(_legacyLast));
            if (HasOnsite) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.OnsiteScan, ToNullable(_onsiteLast));
        }

        /// <summary>
        /// Next scheduled time for each present kind, null if only a start was recorded, as after
        /// SetLast without SetNext.
        /// </summary>
        public IEnumerable<KeyValuePair<ScanIntervals, DateTime?>> GetNext()
        {
            if (HasErrors) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.Actinic, ToNullable(_errorNext));
            if (HasSupplies) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.StandardFull, ToNullable(_supplyNext));
            if (HasMeters) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.Standard, ToNullable(_meterNext));
            if (HasAttributes) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.ObjectScan, ToNullable(_attributeNext));
            if (HasLegacy) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.LegacyMFDMonitoring, ToNullable(_legacyNext));
            if (HasOnsite) yield return new KeyValuePair<ScanIntervals, DateTime?>(ScanIntervals.OnsiteScan, ToNullable(_onsiteNext));
        }

        /// <summary>
        /// Raw Next and Last for each present kind; unlike GetLast and GetNext, unset times reach
        /// ScanStatus as default(DateTime) rather than null.
        /// </summary>
        public IEnumerable<ScanStatus> GetStatus()
        {
            if (HasErrors) yield return new ScanStatus(ScanIntervals.Actinic, _errorNext, _errorLast);
            if (HasSupplies) yield return new ScanStatus(ScanIntervals.StandardFull, _supplyNext, _supplyLast);
            if (HasMeters) yield return new ScanStatus(ScanIntervals.Standard, _meterNext, _meterLast);
            if (HasAttributes) yield return new ScanStatus(ScanIntervals.ObjectScan, _attributeNext, _attributeLast);
            if (HasLegacy) yield return new ScanStatus(ScanIntervals.LegacyMFDMonitoring, _legacyNext, _legacyLast);
            if (HasOnsite) yield return new ScanStatus(ScanIntervals.OnsiteScan, _onsiteNext, _onsiteLast);
        }
    }
}

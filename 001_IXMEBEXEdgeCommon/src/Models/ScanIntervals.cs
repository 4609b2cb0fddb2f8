using System;

namespace IXMEBEX.Edge.Common.Models
{
    /// <summary>
    /// <para>The local scanning intervals. Negative values mean not to AUTO-scan .This enumeration has a
    /// <see cref="FlagsAttribute" />, allowing a bitwise combination of its member values.</para>
    /// <para>NOTE: monitoring sessions are always of higher priority than the below, and should be accounted for
    /// when calculating rollover values for daily scan counts.</para>
    /// </summary>
    [Flags]
    public enum ScanIntervals : int
    {
        None = 0,

        // Value is in seconds since last interval scan. Interval scanning is limited by roll over on daily scan count.

        /// <summary>
        /// (Default: 1hr) Errors are collected at this rate (in seconds). If this value is &lt; 0,
        /// errors are never collected.
        /// </summary>
        Actinic = 1 << 8,

        /// <summary>
        /// (Default: 12hr) Supplies are collected at this rate (in seconds).
        /// If this value is &lt; 0, supplies are never collected.
        /// </summary>
        StandardFull = 1 << 9,

        /// <summary>
        /// (Default: 12hrs) Meters are collected at this rate (in seconds). If this value
        /// is &lt; 0, meters are never collected.
        /// </summary>
        Standard = 1 << 10,

        /// <summary>
        /// (Default: 12hrs) Attributes are collected at this rate (in seconds). If this
        /// value is &lt; 0, attributes are never collected.
        /// </summary>
        ObjectScan = 1 << 11,

        /// <summary>
        /// (Default: 1hr) Legacy printers are collected at this rate (in seconds).
        /// If this value is &lt; 0, excluded from collection.
        /// </summary>
        LegacyMFDMonitoring = 1 << 12,

        /// <summary>
        /// (Default: 24hr/Off) Onsite printers are collected at this rate (in seconds). Notifier and
        /// interface identification will be performed at this interval unless onsite identification threshold
        /// is triggered and forces an interface update. If this value is &lt;0,
        /// excluded from collection.
        /// </summary>
        OnsiteScan = 1 << 13,

        ActScan = Actinic | Standard,

        Default_0_5_24_Hours = Actinic | StandardFull | Standard | ObjectScan,
    }
}

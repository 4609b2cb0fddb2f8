/*
 * Turns plain numbers into TimeSpan values, so a duration reads as 5.Seconds() or 1.5.Minutes();
 * each overload passes straight to the matching TimeSpan factory.
 */
using System;

namespace IXMEBEX.Edge.Common
{
    public static class TimeSpanExtensions
    {
        /// <summary>Seconds since 1970-01-01 UTC.</summary>
        public static long ToUnixTimestamp(this DateTimeOffset value) => value.ToUnixTimeSeconds();

        public static TimeSpan Milliseconds(this int value)
        {
            return TimeSpan.FromMilliseconds(value);
        }

        /// <summary>
        /// On .NET Framework the double factories round to the nearest whole millisecond, so
        /// 1.4.Milliseconds() gives 1 ms.
        /// </summary>
        public static TimeSpan Milliseconds(this double value)
        {
            return TimeSpan.FromMilliseconds(value);
        }

        public static TimeSpan Seconds(this int value)
        {
            return TimeSpan.FromSeconds(value);
        }

        public static TimeSpan Seconds(this double value)
        {
            return TimeSpan.FromSeconds(value);
        }

        public static TimeSpan Minutes(this int value)
        {
            return TimeSpan.FromMinutes(value);
        }

        public static TimeSpan Minutes(this double value)
        {
            return TimeSpan.FromMinutes(value);
        }

        public static TimeSpan Hours(this int value)
        {
            return TimeSpan.FromHours(value);
        }

        public static TimeSpan Hours(this double value)
        {
            return TimeSpan.FromHours(value);
        }

        /// <summary>
        /// A result past TimeSpan.MaxValue, such as int.MaxValue days, makes the factory throw
        /// OverflowException.
        /// </summary>
        public static TimeSpan Days(this int value)
        {
            return TimeSpan.FromDays(value);
        }

        public static TimeSpan Days(this double value)
        {
            return TimeSpan.FromDays(value);
        }
    }
}

/*
 * Clamps ints and TimeSpans to a floor or a ceiling: 3.MinimumValue(5) is 5 and 8.MaximumValue(5)
 * is 5. Nothing checks that a floor lies below a ceiling.
 */
using System;

namespace IXMEBEX.Edge.Common
{
    public static class ValidationExtensions
    {
        public static int MinimumValue(this int value, int minValue)
        {
            return Math.Max(value, minValue);
        }

        public static int MaximumValue(this int value, int maxValue)
        {
            return Math.Min(value, maxValue);
        }

        public static TimeSpan MinimumValue(this TimeSpan value, TimeSpan minValue)
        {
            return value < minValue ? minValue : value;
        }

        public static TimeSpan MaximumValue(this TimeSpan value, TimeSpan maxValue)
        {
            return value > maxValue ? maxValue : value;
        }
    }
}

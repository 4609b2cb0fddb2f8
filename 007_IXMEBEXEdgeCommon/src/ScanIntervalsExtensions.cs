/*
 * Treats ScanIntervals as a flag set. The single-bit members are computed once when the type
 * loads. The methods merge, split or reduce instruction and data-point intervals with bitwise OR
 * and AND.
 */
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Common
{
    public static class ScanIntervalsExtensions
    {
        /// <summary>
        /// x &amp; (x - 1) is zero only for powers of two, so 4 (4 &amp; 3 = 0) stays and composite
        /// 6 (6 &amp; 5 = 4) is dropped. ToList fixes the list once.
        /// </summary>
        public static readonly IEnumerable<ScanIntervals> AllIntervals = EnumExtensions.GetAllValues<ScanIntervals>().Where(x => x != ScanIntervals.None && ((int)x & ((int)x - 1)) == 0).ToList();
        /// <summary>
        /// Must come after AllIntervals because static initializers run in textual order; otherwise
        /// AllIntervals would still be null here.
        /// </summary>
        public static readonly ScanIntervals AllInterval = AllIntervals.Combine();

        public static IEnumerable<ScanInstruction> Consolidate(
            this IEnumerable<ScanInstruction> instructionArray)
        {

            // Instructions with the same Id merge into one whose interval is the OR of theirs. For
            // example, two for id a with bits 1 and 4 become one with 1|4. Evaluation is deferred.
            return instructionArray.GroupBy(x => x.Id).Select(x =>
                new ScanInstruction(x.Key, x.Select(y => y.Interval).Combine()));
        }

        public static void ConvertToSingleInterval(this IEnumerable<ScanInstruction> instructions)
        {
            foreach (var scanInstruction in instructions)
            {
                // Keeps the lowest single-bit interval that is set and changes each item in place.
                // First throws if an interval has no single bit set, such as None.
                scanInstruction.Interval = scanInstruction.Interval.Split().First();
            }
        }

        public static IEnumerable<ScanIntervals> Split(this ScanIntervals scanIntervals)
        {
            foreach (var i in AllIntervals)
                if ((scanIntervals & i) != 0)
                    yield return i;
        }

        public static ScanIntervals GetAllIntervals(this Device device)
        {
            var data = device.Data;
            if (data == null)
                return ScanIntervals.None;
            return GetAllIntervals(data);
        }

        public static ScanIntervals GetAllIntervals(this IEnumerable<DeviceDatapoint> data)
        {
            if (data == null)
                return ScanIntervals.None;

            // ORs the intervals of every data point; an empty sequence gives
            // default(ScanIntervals) through Combine.
            return data.Select(x => x.ScanIntervalTypes).Combine();
        }

    }
}

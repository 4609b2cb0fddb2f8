/*
 * Generic bit-flag helpers for enums. They convert values with Convert.ToInt32, so they suit flag
 * enums whose values fit in an int.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common
{
    public static class EnumExtensions
    {
        public static bool HasAnyFlag<TEnum>(this TEnum value, TEnum flag)
            where TEnum : Enum
        {
            // A flag of zero or a negative flag never matches. For example, value 0b0110 with flag
            // 0b0011 shares bit 0b0010, so it has any but not all of the flag.
            var convertedFlag = Convert.ToInt32(flag);
            return convertedFlag > 0
                   && (Convert.ToInt32(value) & convertedFlag) != 0;
        }

        public static bool HasAllFlags<TEnum>(this TEnum value, TEnum flag)
            where TEnum : Enum
        {
            var convertedFlag = Convert.ToInt32(flag);
            return convertedFlag > 0
                   && (Convert.ToInt32(value) & convertedFlag) == convertedFlag;
        }

        public static IEnumerable<TEnum> GetAllValues<TEnum>()
            where TEnum : Enum
        {
            // Enum.GetValues returns every declared member, including zero and composite members.
            return Enum.GetValues(typeof(TEnum)).Cast<TEnum>();
        }

        public static TEnum Combine<TEnum>(this IEnumerable<TEnum> values)
            where TEnum : Enum
        {
            // An empty sequence gives default(TEnum), which is zero, because Aggregate without a
            // seed throws on empty input.
            if (!values.Any())
                return default(TEnum);
            // The OR'd int is boxed and then unboxed as TEnum, which the runtime allows when
            // TEnum's underlying type is int.
            return values.Aggregate((x, y) => (TEnum)(object)(Convert.ToInt32(x) | Convert.ToInt32(y)));
        }
    }
}

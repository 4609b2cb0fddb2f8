/*
 * Converts raw scan values to a target type. Nulls stay null, and double or float values headed
 * for int are first rounded to four decimals by RoundValue. DateTime targets go through ParseDate,
 * and everything else uses Convert.ChangeType with the invariant culture. Conversion failures
 * surface as exceptions for the caller to handle.
 */
using System;

namespace AuditExport
{
    public class ValueConverter
    {
        public static object ConvertValue(object value, Type targetType)
        {
            if (value != null)
            {
                if (targetType == typeof(int))
                {
                    if (value.GetType() == typeof(double) || value.GetType() == typeof(float))
                    {
                        // Convert.ChangeType then rounds the remaining fraction to the nearest
                        // integer, with halves going to even: 2.49996 becomes 2.5 here and then 2.
                        return Convert.ChangeType(RoundValue(value, 4), targetType);
                    }
                }

                if (targetType == typeof(DateTime))
                {
                    return ParseDate(value, targetType);
                }

                return Convert.ChangeType(value, targetType, System.Globalization.CultureInfo.InvariantCulture);
            }

            return null;
        }

        public static object RoundValue(object value, int decimals)
        {
            if (value != null)
            {
                if (value.GetType() == typeof(double) || value.GetType() == typeof(float))
                {
                    double number = Convert.ToDouble(value);
                    // The cast truncates toward zero, so integral carries the sign, and the
                    // fraction is rounded as a positive number and reapplied below.
                    long integral = (long)number;

                    string text = number.ToString();
                    string separator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator; // Decimal Seperator
                    string fraction = separator + "0";
                    if (text.Contains(separator))
                    {
                        fraction = text.Substring(text.IndexOf(separator));
                    }

                    double fractionValue = double.Parse("0" + fraction);
                    double roundedFraction = Math.Round(fractionValue, decimals, MidpointRounding.AwayFromZero);

                    // Example with a point as separator: -3.14159 gives integral -3 and fraction
                    // text .14159, which rounds to 0.1416, so the result is -3.1416. The result is
                    // boxed as a double even for float input.
                    value = (integral + (number < 0 ? -roundedFraction : roundedFraction));
                }
            }

            return value;
        }

        private static object ParseDate(object value, Type targetType)
        {
            DateTime dt;

            string str = value.ToString();

            if (DateTime.TryParseExact(str, "dd mmm yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dt))
            {
                return dt;
            }
            else
            {
                if (DateTime.TryParseExact(str, "dd MMM yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dt))
                {
                    return dt;
                }
            }

            return Convert.ChangeType(value, targetType, System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}

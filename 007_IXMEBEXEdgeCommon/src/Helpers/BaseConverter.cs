/*
 * Converts a digit string between bases by repeated long division. Each pass divides the whole
 * digit list, read in fromBase, by toBase, writes the quotient digits back over the list without
 * leading zeros, and prepends the remainder as the next output digit. Passes stop once the
 * quotient has no digits left.
 */
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Helpers
{
    public sealed class BaseConverter
    {
        public static string BaseConvert(string inputString, int fromBase, int toBase, string alphabet = null)
        {
            inputString = inputString.ToUpperInvariant();
            string digits = alphabet ?? "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";
            int length = inputString.Length;
            string result = string.Empty;
            // Input is upper-cased first, so lower-case letters in a custom alphabet never match.
            List<int> number = inputString.Select(c => digits.IndexOf(c)).ToList();

            int divideLength;

            do
            {
                int divide = 0;
                divideLength = 0;

                for (int i = 0; i < length; i++)
                {
                    divide = divide * fromBase + number[i];

                    if (divide >= toBase)
                    {
                        if (divideLength == number.Count)
                        {
                            //Increase array size if neccessary
                            number.Add(0);
                        }

                        number[divideLength++] = divide / toBase;
                        divide %= toBase;
                    }
                    else if (divideLength > 0)
                    {
                        if (divideLength == number.Count)
                        {
                            //Increase array size if neccessary
                            number.Add(0);
                        }

                        number[divideLength++] = 0;
                    }
                }

                length = divideLength;
                // Example, "255" from base 10 to 16: pass one leaves quotient digits 1,5 and
                // remainder 12 (C). Pass two leaves no digits and remainder 15 (F), giving "FC".
                result = digits[divide] + result;
            }
            while (divideLength != 0);

            return result;
        }
    }
}

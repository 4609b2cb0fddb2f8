/*
 * Holds a nullable integer beside a value state. The base class value field is left unset, so the
 * number is kept only in NumericValue.
 */
using IXMEBEX.Fallback.PELRARIO.Common;

namespace DataConversion
{
    public class NumericDataValue : PFDataValue
    {
        public readonly int? NumericValue;

        public NumericDataValue() { }
        public NumericDataValue(PFValueState.Enum valueState, int? numericValue)
        {
            this.valuestate = valueState;
            this.NumericValue = numericValue;
        }
        public override string ToString()
        {
            // A null NumericValue gives an empty string.
            return NumericValue.ToString();
        }
    }
}

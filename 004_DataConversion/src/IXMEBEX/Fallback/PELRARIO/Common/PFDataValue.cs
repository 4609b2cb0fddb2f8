/*
 * Pairs a value state with an arbitrary value. Factory methods sort string input into NotExist,
 * OtherError or Complete. Equality and hashing use the state and the trimmed text of the value, so
 * values that print the same after trimming count as equal.
 */
using System;
using System.Runtime.CompilerServices;

namespace IXMEBEX.Fallback.PELRARIO.Common
{
    [Serializable]
    public class PFDataValue
    {
        public PFValueState.Enum valuestate;
        public readonly object value;

        /// <summary>
        /// The parameterless constructor leaves valuestate at its default, Unknown, and value at
        /// null.
        /// </summary>
        public PFDataValue() { }
        public PFDataValue(PFValueState.Enum valueState, object value)
        {
            this.valuestate = valueState;
            this.value = value;
        }
        public static PFDataValue Create(PFValueState.Enum valueState, object value)
        {
            return new PFDataValue(valueState, value);
        }
        /// <summary>
        /// Null gives NotExist, and whitespace-only text gives OtherError. Text that parses as an
        /// int gives Complete, unless it is negative and validatePositiveInteger is set. The stored
        /// value is always the original string, not the parsed number. Example: "-5" gives Complete
        /// by default and OtherError with the flag set; "0" passes because only values below zero
        /// are rejected.
        /// </summary>
        public static PFDataValue CreateMeterFromString(string value, bool validatePositiveInteger = false)
        {
            if (value == null)
                return new PFDataValue(PFValueState.Enum.NotExist, null);
            if (value.Trim() == "")
                return new PFDataValue(PFValueState.Enum.OtherError, value);
            if (Int32.TryParse(value, out int parsed))
                if (validatePositiveInteger && parsed < 0)
                    return new PFDataValue(PFValueState.Enum.OtherError, value);
                else
                    return new PFDataValue(PFValueState.Enum.Complete, value);
            // Reached for non-numeric text or numbers outside the int range, such as "3000000000".
            return new PFDataValue(PFValueState.Enum.OtherError, value);
        }
        public static PFDataValue CreateValueFromString(string value)
        {
            if (value == null)
                return new PFDataValue(PFValueState.Enum.NotExist, null);
            if (value.Trim() == "")
                return new PFDataValue(PFValueState.Enum.OtherError, value);
            return new PFDataValue(PFValueState.Enum.Complete, value);
        }

        public static explicit operator string(PFDataValue datavalue)
        {
            // The cast reads datavalue.value directly, so datavalue itself must not be null. A
            // null inner value gives null here, while ToString gives an empty string.
            return datavalue.value?.ToString();
        }
        [SpecialName]
        public static string op_Concatenate(PFDataValue datavalue, string str)
        {
            return datavalue?.ToString() + str;
        }
        [SpecialName]
        public static string op_Concatenate(string str, PFDataValue datavalue)
        {
            return str + datavalue?.ToString();
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (this == obj) return true;
            if (obj.GetType() != GetType()) return false;
            PFDataValue val = obj as PFDataValue;
            if (val == null) return false;
            // Example: with the same state, "12" and " 12 " are equal, and so are the int 12 and
            // the string "12", because both format to "12".
            if (valuestate == val.valuestate && $"{value}".Trim() == $"{val.value}".Trim())
                return true;
            return false;
        }

        public override int GetHashCode()
        {
            // Uses the same trimmed text as Equals, so equal instances get equal hashes.
            int hash = $"{value}".Trim().GetHashCode();
            hash = hash * 37 ^ valuestate.GetHashCode();
            return hash;
        }

        public override string ToString()
        {
            return value?.ToString() ?? "";
        }
    }
}

/*
 * Holds an array of error dictionaries under a new field that hides the base value field, which
 * stays null. ToString joins every key/value pair into one text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DataConversion;

namespace IXMEBEX.Fallback.PELRARIO.Common
{
    [Serializable]
    public class PFDataValueErrors : PFDataValue
    {
        public new readonly SerializableDictionary<string, string>[] value;

        public PFDataValueErrors() { }
        public PFDataValueErrors(PFValueState.Enum valueState, SerializableDictionary<string, string>[] value)
        {
            this.valuestate = valueState;
            this.value = value;
        }

        public override string ToString()
        {
            string errors = string.Empty;
            if (value != null)
            {
                foreach (var item in value)
                {
                    // The line break goes only between dictionaries, and pairs in one dictionary
                    // follow each other with no separator. Example: {a:1, b:2} and {c:3} give "a:
                    // 1b: 2\r\nc: 3". An empty first dictionary adds no line break before the next
                    // one.
                    errors += string.IsNullOrEmpty(errors) ? "" : "\r\n";
                    errors = ((IEnumerable<KeyValuePair<string, string>>)item).Aggregate(errors, (current, pair) => $"{current}{pair.Key}: {pair.Value}");
                }
            }
            return errors;
        }
    }
}

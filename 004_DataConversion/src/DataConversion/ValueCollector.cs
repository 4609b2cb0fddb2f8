using IXMEBEX.Fallback.PELRARIO.Common;
using System;
using System.Collections.Generic;

namespace DataConversion
{
    internal class ValueCollector
    {
        public PFValueState.Enum ValueState { get; private set; } = PFValueState.Enum.None;

        public List<SerializableDictionary<string, string>> Values { get; } = new List<SerializableDictionary<string, string>>();

        public void AddValue(string originalValue, Dictionary<string, string> values, PFValueState.Enum state)
          => this.AddValue(originalValue, new SerializableDictionary<string, string>(values, value => value ?? ""), state);

        public void AddValue(
          string originalValue,
          SerializableDictionary<string, string> values,
          PFValueState.Enum state)
        {
            if (values != null && values.Count > 0)
            {
                values.Add(StringTable.c85148a9403e6ab94c72458cb0bc361bf(77), originalValue);
                Values.Add(values);
            }
            this.ValueState = StateMerger.MergeStates(this.ValueState, state);
        }

        public void UpdateValueState(PFValueState.Enum state)
        {
            this.ValueState = StateMerger.MergeStates(this.ValueState, state);
        }
    }
}

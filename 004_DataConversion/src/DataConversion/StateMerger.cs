/*
 * Combines value states reported for the same key, keeping whichever state ranks higher.
 * GetStatePriority supplies the ranks by reading an integer for each state from embedded data, so
 * the ordering is not visible in code. MergeStateInto updates a dictionary entry in place. It
 * ignores an incoming Unknown and always replaces a stored Unknown. MergeStates applies the same
 * rule to two loose states, and on equal rank the first state stays.
 */
using System.Collections.Generic;
using IXMEBEX.Fallback.PELRARIO.Common;

namespace DataConversion
{
    internal class StateMerger
    {
        public static void MergeStateInto(ref Dictionary<string, PFValueState.Enum> MIBVals, string memberKey, PFValueState.Enum value)
        {
            if (MIBVals.ContainsKey(memberKey))
            {
                // An incoming Unknown never overwrites an existing entry, whatever that entry
                // holds.
                if (value != PFValueState.Enum.Unknown)
                {
                    if ((MIBVals[memberKey] == value)) return;

                    // A stored Unknown is replaced without a priority lookup; for example, stored
                    // Unknown plus new Timeout leaves Timeout.
                    if (MIBVals[memberKey] == PFValueState.Enum.Unknown)
                    {
                        MIBVals[memberKey] = value;
                    }
                    else
                    {
                        int origOrder = GetStatePriority(MIBVals[memberKey]);
                        int newOrder = GetStatePriority(value);

                        // The comparison is strict, so a new state with the same rank as the
                        // stored one leaves the stored one in place.
                        if (newOrder > origOrder)
                        {
                            MIBVals[memberKey] = value;
                        }
                    }
                }
            }
            else //Add new
            {
                MIBVals.Add(memberKey, value);
            }
        }

        public static PFValueState.Enum MergeStates(PFValueState.Enum first, PFValueState.Enum second)
        {
            // An Unknown second state short-circuits to a state read from embedded data, without
            // comparing ranks.
            if (second == PFValueState.Enum.Unknown)
                return (PFValueState.Enum)EmbeddedDataReader.ReadInt32(5160);

            if (first == second)
                return first;

            int origOrder = GetStatePriority(first);
            int newOrder = GetStatePriority(second);
            if (newOrder <= origOrder)
                return first;

            return second;
        }

        public static int GetStatePriority(PFValueState.Enum valueState)
        {
            switch (valueState)
            {
                case PFValueState.Enum.Unknown:
                    return EmbeddedDataReader.ReadInt32(5164);
                case PFValueState.Enum.NotExist:
                    return EmbeddedDataReader.ReadInt32(5168);
                case PFValueState.Enum.Complete:
                    return EmbeddedDataReader.ReadInt32(5172);
                case PFValueState.Enum.Masked:
                    return EmbeddedDataReader.ReadInt32(5176);
                case PFValueState.Enum.Timeout:
                // Timeout and Incomplete share one rank, so neither displaces the other when
                // merged.
                case PFValueState.Enum.Incomplete:
                    return EmbeddedDataReader.ReadInt32(5180);
                case PFValueState.Enum.OtherError:
                    return EmbeddedDataReader.ReadInt32(5184);
                default:
                    // Any state not listed above falls to this shared default rank.
                    return EmbeddedDataReader.ReadInt32(5188);
            }
        }
    }
}

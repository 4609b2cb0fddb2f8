/*
 * Decides which collection engine a device uses by looking at scan-instruction ids. The ids can
 * come from a Device's stored data points, from a raw value dictionary keyed by id, or from a list
 * of ScanInstruction objects. The three public overloads only turn their input into a sequence of
 * id strings. They pass it to one private method, which applies the prefix rules.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Common
{
    public static class DeviceExtensions
    {
        /// <summary>
        /// Get the currently used CollectionEngine for the device regardless
        /// of how the device was built: with raw data values or from persisted data from previous executions
        /// </summary>
        public static CollectionEngineType GetCollectionEngineType(this Device device)
        {
            // A null device or a null Data property gives a null sequence, which the core method
            // maps to Waiting.
            var scanInstructions = device?.Data?.Select(x => x.ScanInstructionId);
            return GetCollectionEngineType(scanInstructions);
        }

        public static CollectionEngineType GetCollectionEngineType(this IDictionary<string, DataValue> rawValues)
        {
            return GetCollectionEngineType(rawValues?.Select(x => x.Key));
        }

        public static CollectionEngineType GetCollectionEngineType(this IEnumerable<ScanInstruction> scanInstructions)
        {
            // This overload has no null guard, so Select needs a non-null sequence here.
            return GetCollectionEngineType(scanInstructions.Select(x => x.Id));
        }

        private static CollectionEngineType GetCollectionEngineType(IEnumerable<string> scanInstructions)
        {
            if (scanInstructions == null)
                return CollectionEngineType.Waiting;

            var hasUnknown = false;
            // The first id with a known prefix decides the result, so ["x", "onsite;a"] returns
            // Onsite. Every id must be non-null because StartsWith is called on each one.
            foreach (var instructionId in scanInstructions)
            {
                if (instructionId.StartsWith("pelrario;"))
                    return CollectionEngineType.PELRARIO;

                if (instructionId.StartsWith("onsite;"))
                    return CollectionEngineType.Onsite;

                hasUnknown = true;
            }

            // hasUnknown is still false here only for an empty sequence. Any id without a known
            // prefix, for example ["x"], leads to Pulse.
            if (!hasUnknown)
                return CollectionEngineType.Waiting;

            return CollectionEngineType.Pulse;
        }
    }
}

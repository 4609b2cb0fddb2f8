using System;
using System.Collections.Generic;

namespace IXMEBEX.Fallback.PELRARIO.Common.ScanData
{
    /// <summary>
    /// One SNMP value as the legacy collection engine reads it: the oid, the value as text (or its raw bytes) and its state.
    /// </summary>
    public class MibResult
    {
        public MibResult(string oidString)
        {
            OidString = oidString;
        }

        public string OidString { get; set; }

        public string ReturnedValue { get; set; }

        public string DataType { get; set; }

        public byte[] HexValue { get; set; }

        public string HexValueAsString => HexValue == null ? null : BitConverter.ToString(HexValue).Replace("-", "");

        public PFValueState.Enum ValueState { get; set; }
    }

    /// <summary>
    /// The values of an oid sub-tree, in the order read.
    /// </summary>
    public class MibResults : List<MibResult>
    {
    }
}

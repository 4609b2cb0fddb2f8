namespace IXMEBEX.Edge.Common.ModelDefinitions
{
    public enum MatchInstructionType
    {
        /// <summary>
        /// Collector specific. Compares to local variables
        /// </summary>
        String = 1,

        /// <summary>
        /// Collector specific. Compares to SNMP error strings
        /// </summary>
        SnmpError,
    }
}

namespace Zenvivia.Printing.LegacyAdapter
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Net;
    using System.Text;
    using System.Threading;

    using Snmp;

    /// <summary>
    /// Enables communication with a SNMP device, like printers
    /// </summary>
    public interface IOnsiteSnmp : IDisposable
    {
        /// <summary>
        /// Gets the IP address of the device being communicated with.
        /// </summary>
        IPAddress IPAddress { get; }

        int Timeout { get; set; }

        bool IsZenviviaAgent { get; }

        Encoding LocalEncoding { get; set; }

        /// <summary>
        /// Gets the SNMP data for the input oid
        /// </summary>
        /// <param name="oid">The OID to query</param>
        /// <returns>The data associated with that OID</returns>
        SnmpVariable Get(string oid);

        /// <summary>
        /// Gets the SNMP data for the input oid
        /// </summary>
        /// <param name="oid">The OID to query</param>
        /// <returns>The data associated with that OID</returns>
        [Obsolete("Pulse manages SNMP retries and timeout settings")]
        SnmpVariable GetEx(string oid);

        /// <summary>
        /// Gets the SNMP data for the oid following the oid given
        /// </summary>
        /// <param name="oid">The OID that precedes the OID we want to query</param>
        /// <returns>The data associated with the OID we queried</returns>
        SnmpVariable GetNext(string oid);

        /// <summary>
        /// Gets the SNMP data for the oid following the oid given
        /// </summary>
        /// <param name="oid">The OID that precedes the OID we want to query</param>
        /// <returns>The data associated with the OID we queried</returns>
        [Obsolete("Pulse manages SNMP retries and timeout settings")]
        SnmpVariable GetNextEx(string oid);

        /// <summary>
        /// Gets a column of integer values
        /// </summary>
        /// <param name="startOid">The starting OID</param>
        /// <param name="prefix">The OID prefix that should match the starting OID values.</param>
        /// <param name="metersTable">The meters table.</param>
        /// <param name="columnName">The meter column name to find.</param>
        /// <param name="valueType">The value type of the meter.</param>
        /// <param name="cancellationToken">Triggers when the process is canceled.</param>
        /// <returns>The row indexes of the entry that has a non zero value.</returns>
        List<int> GetEntireColumn(string startOid, string prefix, ref DataTable metersTable, string columnName, string valueType, CancellationToken cancellationToken);

        /// <summary>
        /// Gets a column of integer values
        /// </summary>
        /// <param name="startOid">The starting OID</param>
        /// <param name="prefix">The OID prefix that should match the starting OID values.</param>
        /// <param name="columnIndex">The OID of the column that will have the index appended, assumed to be a string</param>
        /// <param name="metersTable">The meters table.</param>
        /// <param name="selectedRowIndexes">The row indexes of the entry to set the values.</param>
        /// <param name="cancellationToken">Triggers when the process is canceled.</param>
        void GetSelectiveColumn(string startOid, string prefix, string columnIndex, ref DataTable metersTable, List<int> selectedRowIndexes, CancellationToken cancellationToken);
    }
}

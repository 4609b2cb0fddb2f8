using System;
using System.Collections.Generic;
using System.Data;
using System.Net;
using System.Text;
using System.Threading;

namespace IXMEBEX.Fallback.Onsite.Common.Models
{
    /// <summary>
    /// Defines onsite SNMP operations. This is needed mainly to have flexibility
    /// in mocking snmp object in unit tests.
    /// </summary>
    public interface IOnsiteSnmp : IDisposable
    {
        IPAddress IPAddress { get;  }
        int Timeout { get; set; }
        bool IsZenviviaAgent { get; }
        Encoding LocalEncoding { get; set; }

        /// <summary>
        /// Performs SNMP Numeric Get operations.
        /// </summary>
        /// <param name="oid">SNMP OID</param>
        /// <returns>Object SNMPPACKET</returns>
        AuditExport.ScanValue Get(string oid);

        /// <summary>
        /// Performs SNMP Get EX, using EngId and EngBoot counters.
        /// </summary>
        /// <param name="oid">SNMP OID</param>
        /// <returns>Object SNMPPACKET</returns>
        AuditExport.ScanValue GetEx(string oid);

        /// <summary>
        /// Performs SNMP GetNext operation.
        /// </summary>
        /// <param name="oid">SNMP OID</param>
        /// <returns>Object SNMPPACKET</returns>
        AuditExport.ScanValue GetNext(string oid);

        /// <summary>
        /// Performs SNMP GetNext operation, with EngId and EngBoot counters.
        /// </summary>
        /// <param name="oid">SNMP OID</param>
        /// <returns>Object SNMPPACKET</returns>
        AuditExport.ScanValue GetNextEx(string oid);


        /// <summary>
        /// Performs BUlk SNMP Get operation to retrieve entire column.
        /// </summary>
        /// <param name="startOid">SNMP OID</param>
        /// <param name="prefix">SNMP OID</param>
        /// <param name="metersTable">resulting DataTable</param>
        /// <param name="columnName">matches in case variant</param>
        /// <param name="valueType">SNMP Packet value type</param>
        /// <param name="cancellationToken">Triggers when the process is canceled.</param>
        /// <returns>indexes of updated rows</returns>
        List<int> GetEntireColumn(string startOid, string prefix, ref DataTable metersTable, string columnName, string valueType, CancellationToken cancellationToken);

        /// <summary>
        /// Performs BUlk SNMP Get operation to retrieve specified rows.
        /// </summary>
        /// <param name="startOid">SNMP OID</param>
        /// <param name="prefix">SNMP OID</param>
        /// <param name="columnIndex">SNMP OID</param>
        /// <param name="metersTable">resulting DataTable</param>
        /// <param name="selectedRowIndexes">indexes of metersTable rows to be updated</param>
        /// <param name="cancellationToken">Triggers when the process is canceled.</param>
        void GetSelectiveColumn(string startOid, string prefix, string columnIndex, ref DataTable metersTable, List<int> selectedRowIndexes, CancellationToken cancellationToken);
    }
}

/*
 * Adapts the engine's queued SNMP layer to the IOnsiteSnmp interface used by the BriroVan engine.
 * Get and GetNext send parsed OIDs to the base class. The base class maps raw results through
 * PrinterAudit.BriroVanExtensions.ToSnmpValue, using ByteDataToStringHpSafe to decode bytes. The
 * Ex methods only forward. GetEntireColumn walks one table column into a DataTable and returns the
 * rows holding positive integers. GetSelectiveColumn then fetches another column for just those
 * rows.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Fallback.Onsite.Common.Models;
using BriroVan.Engine;
using Lextm.SharpSnmpLib;
using NLog;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Threading;
using MibOidData = AuditExport.ScanValue;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public sealed class OnsiteSnmpWrapper : EmbeddedEngineSnmp<MibOidData>, IOnsiteSnmp
    {
        public OnsiteSnmpWrapper(Communication.IAsyncSnmp snmp, SnmpDevice device) : base(snmp, device, CollectionEngineType.OnsiteSnmpWrapper)
        { }

        /// <summary>
        /// Passed with every Get and GetNext, so changing it affects all later decoding.
        /// </summary>
        public Encoding LocalEncoding { get; set; } = Encoding.UTF8;

        [Obsolete("Pulse manages SNMP retries and timeout settings")]
        public int Timeout { get; set; }        

        public bool IsZenviviaAgent
        {
            get
            {
                // 1.3.6.1.4.1.21866.1.1 is official ZENVIVIA SNMP descriptor for ssIpTxU
                // 1.3.6.1.4.1.21866 is found on sysObjectID of most if not all agents
                // 1.3.6.1.4.1.36425 is found on sysObjectID for gen2 or mib2+ibm branch and is the vendor's IANA enterprise code
                return Get(MibBase.mgmt.mib2.system.sysObjectId.ToStringTrimmed())?.Value?.ToString() == "1.3.6.1.4.1.21866.1.1";
            }
        }

        public MibOidData Get(string oid)
        {
            return PulseSnmpGet(new ObjectIdentifier(oid), LocalEncoding);
        }

        [Obsolete("Pulse manages SNMP retries and timeout settings")]
        public MibOidData GetEx(string oid)
        {
            return Get(oid);
        }

        public MibOidData GetNext(string oid)
        {
            return PulseSnmpGetNext(new ObjectIdentifier(oid), LocalEncoding);
        }

        [Obsolete("Pulse manages SNMP retries and timeout settings")]
        public MibOidData GetNextEx(string oid)
        {
            return GetNext(oid);
        }

        /// <summary>
        /// Adds the column and then walks it with GET-NEXT, one row per answer. The column is
        /// int-typed only when it is named "ValueColumn" and valueType is empty or "int". For
        /// example, answers 5, 0 and 12 fill rows 1 to 3 with 5, DBNull and 12 and return [1, 3].
        /// </summary>
        public List<int> GetEntireColumn(string startOid, string prefix, ref DataTable metersTable, string columnName, string valueType, CancellationToken cancellationToken = default)
        {
            List<int> outputCollection = new List<int>();
            metersTable.Columns.Add(columnName, columnName.Equals("ValueColumn") && (string.IsNullOrEmpty(valueType) || valueType.Equals("int")) ? typeof(int) : typeof(string));
            MibOidData toUse;
            string oid = startOid;
            int rowNum = 0;
            while (true)
            {
                try
                {
                    toUse = GetNextEx(prefix + oid);
                    // The walk stops on a missing answer, on an answer that did not move past
                    // startOid or the last OID, or on an OID that no longer contains startOid as a
                    // substring.
                    if (toUse == null || toUse.Value == null || startOid.Equals(toUse.ObjectIdentifier) || oid.Equals(toUse.ObjectIdentifier) || !toUse.ObjectIdentifier.Contains(startOid))
                        break;

                    rowNum++;
                    oid = toUse.ObjectIdentifier;
                    // Rows are appended only when missing, so later columns fill rows that an
                    // earlier column created.
                    if (metersTable.Rows.Count < rowNum)
                    {
                        DataRow newRow = metersTable.NewRow();
                        metersTable.Rows.Add(newRow);
                    }
                    if (int.TryParse(toUse.Value.ToString(), out int intVal))
                    {
                        if (intVal > 0)
                            outputCollection.Add(rowNum);
                        // Row numbers are 1-based; zero and negative integers are stored as DBNull
                        // and are not returned.
                        metersTable.Rows[rowNum - 1][columnName] = intVal <= 0 ? (object)DBNull.Value : intVal;
                    }
                    else
                    {
                        // Writing non-numeric text into an int-typed column throws, which ends the
                        // walk through the catch below.
                        metersTable.Rows[rowNum - 1][columnName] = toUse.Value.ToString();
                    }
                }
                catch (Exception ex)
                {
                    // Any failure ends the walk quietly; the rows filled so far and the row
                    // numbers collected so far are kept.
                    _log.Debug("GetEntireColumn error: " + ex.GetBaseException().Message);
                    break;
                }
            }

            return outputCollection;
        }

        /// <summary>
        /// Adds a string column named "Column" plus columnIndex. One GET-NEXT finds the first
        /// instance OID. Each selected row then fetches that OID with its last arc replaced by the
        /// row number. For example, "1.3.6.1.4.1.99.5.1" and row 3 give "1.3.6.1.4.1.99.5.3".
        /// </summary>
        public void GetSelectiveColumn(string startOid, string prefix, string columnIndex, ref DataTable metersTable, List<int> selectedRowIndexes, CancellationToken cancellationToken = default)
        {
            string columnName = "Column" + columnIndex;
            metersTable.Columns.Add(columnName, typeof(string));
            string startingOid = startOid;
            try
            {
                MibOidData toUse = GetNextEx(prefix + startingOid);
                if (toUse == null || toUse.Value == null || !toUse.ObjectIdentifier.Contains(startOid))
                    return;

                startingOid = toUse.ObjectIdentifier;
                foreach (var toFill in selectedRowIndexes)
                {
                    var newToUse = startingOid.Split('.');
                    newToUse[newToUse.Length - 1] = toFill + "";
                    startingOid = String.Join(".", newToUse);
                    toUse = GetEx(prefix + startingOid);
                    // Row numbers are 1-based and must already exist in metersTable, as
                    // GetEntireColumn leaves them.
                    metersTable.Rows[toFill - 1][columnName] = toUse.Value.ToString();
                }
            }
            catch (Exception ex)
            {
                // The first failure stops filling; cells already written stay.
                _log.Debug("GetSelectiveColumn error: " + ex.GetBaseException().Message);
            }
        }

        protected override MibOidData MapToMibResult(SnmpResult result, Encoding localEncoding, bool getNext = false)
        {
            // Conversion, logging and GET-NEXT handling are delegated to the shared extension,
            // with this class's decoder for byte data.
            return PrinterAudit.BriroVanExtensions.ToSnmpValue(result, localEncoding, _log, getNext, ByteDataToStringHpSafe);
        }

        /// <summary>
        /// Decodes bytes with the given encoding and returns null for null data. Data starting with
        /// 0xFD, 0xE8 drops those two bytes, or four when the next two are 1 and 21. For example,
        /// {0xFD, 0xE8, 1, 21, 0x41} decodes only the last byte.
        /// </summary>
        internal static string ByteDataToStringHpSafe(byte[] data, Encoding encoding)
        {
            if (data == null)
                return null;
            if (data.Length >= 2 && data[0] == 0xFD && data[1] == 0xE8)
            {
                int skip = (data.Length >= 4 && data[2] == 1 && data[3] == 21) ? 4 : 2;
                return encoding.GetString(data.Skip(skip).ToArray());
            }
            else
                return encoding.GetString(data);
        }
    }
}

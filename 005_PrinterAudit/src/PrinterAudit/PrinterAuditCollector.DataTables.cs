using System;
using System.Collections;
using System.Data;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.Models;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace PrinterAudit
{
    /// <summary>
    /// Class to represent all Printer Audit Get logic.
    /// </summary>
    public sealed partial class PrinterAuditCollector : IDisposable
    {
        #region Methods

        #region Private Methods

        /// <summary>
        /// Sums the values of the child operations.
        /// </summary>
        /// <param name="edgeSnmp">IOnsiteSnmp instance</param>
        /// <param name="ip">Ip of the device</param>
        /// <param name="port">Port of the device</param>
        /// <param name="op">TableOperation instance</param>
        /// <param name="datatables">Datatables instance</param>
        /// <param name="printerAuditData">PrinterAuditData instance</param>
        /// <param name="boolResults"></param>
        /// <param name="defaultValues"></param>
        /// <param name="ct"></param>
        /// <returns></returns>
        private object SumOids(IOnsiteSnmp  edgeSnmp, string ip, int port, TableOperation op, ref Dictionary<string, DataTable> datatables, ref PrinterAuditData printerAuditData, ref Dictionary<AuditField, bool> boolResults, string[] defaultValues, CancellationToken ct)
        {
            var value = Convert.ToDouble(0);
            var val = Convert.ToDouble(0);
            var anyNonNullValue = false;

            foreach (var op1 in op.Children)
            {
                var temp = EvaluateOperand(edgeSnmp, ip, port, op1, ref datatables, ref printerAuditData, ref boolResults, defaultValues, ct);
                if (temp != null)
                {
                    if (double.TryParse(temp.ToString(), out val))
                    {
                        value += val;
                        anyNonNullValue = true;
                    }
                }
            }

            return anyNonNullValue ? value : (object)null;
        }

        /// <summary>
        /// Gets the difference of the values of the first two child operations.
        /// </summary>
        /// <param name="edgeSnmp">IOnsiteSnmp instance</param>
        /// <param name="ip">Ip of the device</param>
        /// <param name="port">Port of the device</param>
        /// <param name="op">TableOperation instance</param>
        /// <param name="datatables">Datatables instance</param>
        /// <param name="printerAuditData">PrinterAuditData instance</param>
        /// <param name="boolResults"></param>
        /// <param name="defaultValues"></param>
        /// <param name="ct"></param>
        /// <returns></returns>
        private object SubtractOids(IOnsiteSnmp  edgeSnmp, string ip, int port, TableOperation op, ref Dictionary<string, DataTable> datatables, ref PrinterAuditData printerAuditData, ref Dictionary<AuditField, bool> boolResults, string[] defaultValues, CancellationToken ct)
        {
            object valueFromDataTable = null;
            var value1 = EvaluateOperand(edgeSnmp, ip, port, op.Children[0], ref datatables, ref printerAuditData, ref boolResults, defaultValues, ct);
            if (value1 != null)
            {
                var value = double.Parse(value1.ToString());
                valueFromDataTable = value;

                if (op.Children.Length > 1)
                {
                    var value2 = EvaluateOperand(edgeSnmp, ip, port, op.Children[1], ref datatables, ref printerAuditData, ref boolResults, defaultValues, ct);
                    if (value2 != null)
                    {
                        var value2Int = double.Parse(value2.ToString());
                        valueFromDataTable = value - value2Int;
                    }
                }
            }

            return valueFromDataTable;
        }

        /// <summary>
        /// Gets the value from Datatable
        /// </summary>
        /// <param name="opCs">OperationColumn instances</param>
        /// <param name="aggregate">Aggregate value</param>
        /// <param name="datatable">Datatable</param>
        /// <returns></returns>
        private object EvaluateColumnRules(OperationColumn[] opCs, string aggregate, DataTable datatable)
        {
            string filterString = "";
            string valueColName = "value_col_name";
            for (var index = 0; index < opCs.Length; index++)
            {
                var auditConditions = opCs[index];
                if (index != 0)
                {
                    filterString += " AND ";
                }

                if (auditConditions.Name != null)
                {
                    if (auditConditions.Value.Contains("."))
                    {
                        if (auditConditions.Value.StartsWith("'"))
                        {
                            var strSubStr = "[" + auditConditions.Value.Substring(1).Replace(".", "_") + "]";
                            filterString += auditConditions.Name + " = " + strSubStr;
                        }
                        else
                        {
                            var strSubStr1 = "[" + auditConditions.Value.Replace(".", "_") + "]";
                            filterString += auditConditions.Name + " = " + strSubStr1;
                        }
                    }
                    else if (auditConditions.Value.StartsWith("'"))
                    {
                        filterString += auditConditions.Name + " in(" + auditConditions.Value.Substring(1) + ")";

                    }
                    else
                    {
                        filterString += auditConditions.Name + " in(" + auditConditions.Value + ")";
                    }
                }
            }

            try
            {
                if (aggregate.Equals("max"))
                {
                    var row = datatable.Select(filterString);
                    if (row.Length == 0)
                    {
                        return null;
                    }
                    var resultSet = datatable.Compute("isnull(max(" + valueColName + "),0)", filterString);
                    if (resultSet != null && double.TryParse(resultSet.ToString(), out double d))
                    {
                        return double.Parse(resultSet.ToString());
                    }
                    else
                    {
                        return null;
                    }
                }
                else if (aggregate.Equals("val_col_name"))
                {
                    var row = datatable.Select(filterString);
                    if (row.Length > 0)
                    {
                        if (row[0][valueColName] != null)
                        {
                            if (!String.IsNullOrEmpty(row[0][valueColName].ToString()))
                            {
                                return row[0][valueColName];
                            }
                        }
                    }

                    return null;
                }
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// Method to get the value from datatable.
        /// </summary>
        /// <param name="op">TableOperation instance</param>
        /// <param name="datatables">Dictionary of datatables</param>
        /// <param name="tableName">Table Name</param>
        /// <returns>value found, or null</returns>
        private object GetTableValue(TableOperation op, Dictionary<string, DataTable> datatables, string tableName)
        {
            if (datatables != null)
            {
                if (op.Columns != null)
                {
                    if (op.Columns.Length > 0)
                    {
                        var opResult = EvaluateColumnRules(op.Columns, op.Label, datatables[tableName]);

                        if (opResult != null)
                        {
                            return opResult;
                        }
                    }
                }
            }

            // No match found for this set of conditions in the given datatables.
            return null;
        }

        /// <summary>
        /// Gets the numeric value from the given table.
        /// </summary>
        /// <param name="op">TableOperation instance</param>
        /// <param name="datatables">Datatables instance</param>
        /// <param name="tableName">TableName</param>
        /// <returns></returns>
        private object GetTableNumber(TableOperation op, Dictionary<string, DataTable> datatables, string tableName)
        {
            if (datatables != null)
            {
                if (op.Columns != null)
                {
                    if (op.Columns.Length > 0)
                    {
                        double opResultBoolean;
                        var opResult = EvaluateColumnRules(op.Columns, op.Label, datatables[tableName]);
                        if (opResult != null)
                        {
                            if (double.TryParse(opResult.ToString(), out opResultBoolean))
                            {
                                return double.Parse(opResult.ToString());
                            }
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Gets the value of an audit field, querying it when it is not known yet.
        /// </summary>
        /// <param name="edgeSnmp">IOnsiteSnmp instance</param>
        /// <param name="ip">Ip of the device</param>
        /// <param name="port">Port</param>
        /// <param name="op">TableOperation instance</param>
        /// <param name="datatables">Datatables instance</param>
        /// <param name="printerAuditData">printerAudit Data</param>
        /// <param name="boolResults"></param>
        /// <param name="defaultValues"></param>
        /// <param name="ct"></param>
        /// <returns></returns>
        private object ReadCachedAuditField(IOnsiteSnmp  edgeSnmp, string ip, int port, TableOperation op, ref Dictionary<string, DataTable> datatables, ref PrinterAuditData printerAuditData, ref Dictionary<AuditField, bool> boolResults, string[] defaultValues, CancellationToken ct)
        {
            string inDatatable = op.Label.Substring("inDatatable.".Length);

            try
            {
                var inDatatableEnumValue = (AuditField)Enum.Parse(typeof(AuditField), inDatatable);
                // Return the already known value of the field.
                if (boolResults.ContainsKey(inDatatableEnumValue) && boolResults[inDatatableEnumValue])
                {
                    return printerAuditData[inDatatableEnumValue];
                }
                else
                {
                    var availableAuditWalks = new Hashtable();
                    var index = PrinterAuditHelpers.IndexOfAuditField(inDatatableEnumValue);
                    string boolResultOperationId = defaultValues[index];
                    object boolResult = null;

                    if (boolResultOperationId != null)
                    {
                        // Get the boolean result.
                        boolResult = TryQueryAuditField(edgeSnmp, port, ref datatables, ref boolResults, availableAuditWalks,
                            ref printerAuditData, ip, defaultValues, inDatatableEnumValue, boolResultOperationId, ct);

                        // If this coverage was not definitive set it to what just obtained. thereby memoising this result.
                        if (!printerAuditData.HasIndefiniteValue(inDatatableEnumValue))
                        {
                            printerAuditData[inDatatableEnumValue] = boolResult;

                            // Returned result can now be trusted as consistent.
                            boolResults[inDatatableEnumValue] = true;
                        }
                    }

                    // Dispose all audits which were retrieved for this bool.
                    foreach (IDisposable availableAuditWalk in availableAuditWalks.Values)
                    {
                        availableAuditWalk.Dispose();
                    }

                    return boolResult;
                }
            }
            catch (Exception e)
            {
                Log.Log(LogLevel.Error, "Could not parse boolean audit name " + inDatatable + ". " + e.Message, Array.Empty<object>());
            }

            return null;
        }

        /// <summary>
        /// Evaluates the expression named by the operation.
        /// </summary>
        /// <param name="edgeSnmp">IOnsiteSnmp instance</param>
        /// <param name="ip">Ip of the device</param>
        /// <param name="port">Port</param>
        /// <param name="op">TableOperation instance</param>
        /// <param name="datatables">Datatables instance</param>
        /// <param name="printerAuditData">printerAudit Data</param>
        /// <param name="boolResults"></param>
        /// <param name="defaultValues"></param>
        /// <param name="ct"></param>
        /// <returns></returns>
        private object ReadOptionalField(IOnsiteSnmp  edgeSnmp, string ip, int port, TableOperation op, ref Dictionary<string, DataTable> datatables, ref PrinterAuditData printerAuditData, ref Dictionary<AuditField, bool> boolResults, string[] defaultValues, CancellationToken ct)
        {
            string inDatatable = op.Label.Substring("inDatatable.".Length);
        
            try
            {
                object value = null;
                if (inDatatable != null)
                {
                    value = Evaluate(inDatatable, edgeSnmp, ip, null, port, null, ref datatables, ref printerAuditData, ref boolResults, defaultValues, ct);
                }
                return value;
            }
            catch (Exception exception)
            {
                Log.Log(LogLevel.Error, "Something went wrong while trying to parse the boolean audit name from audit walk " + exception.Message, Array.Empty<object>());
            }

            return null;
        }

        /// <summary>
        /// Executes the intrusive audit walk and saves the data in datatable.
        /// </summary>
        /// <param name="edgeSnmp">IOnsiteSnmp instance</param>
        /// <param name="ip">Ip of the device</param>
        /// <param name="datatables">datatables of previous intrusive audit</param>
        /// <param name="defaultValues"></param>
        /// <param name="tableName">Name of the datatable</param>
        /// <param name="ct"></param>
        /// <returns></returns>
        public Dictionary<string, DataTable> LoadTables(IOnsiteSnmp  edgeSnmp, string ip, ref Dictionary<string, DataTable> datatables, string[] defaultValues, string tableName, CancellationToken ct)
        {
            if (!string.IsNullOrEmpty(tableName))
            {
                if (datatables == null || !datatables.ContainsKey(tableName))
                {
                    //
                    // Only perform the intrusive part of the audit if intrusive walk files are configured.
                    //
                    if (defaultValues[PrinterAuditHelpers.IndexOfAuditField(AuditField.INTRUSIVE_AUDIT_WALK_FILENAME)] != null)
                    {
                        //
                        // Start time of this intrusive walk file.
                        //
                        DateTime walkStatTime = DateTime.Now;

                        // Create a new datatable to store all our audit results.
                        if (datatables == null)
                        {
                            datatables = new Dictionary<string, DataTable>();
                        }

                        datatables[tableName] = new DataTable();

                        // Get the capability audit file.
                        var intrusiveFile = defaultValues[PrinterAuditHelpers.IndexOfAuditField(AuditField.INTRUSIVE_AUDIT_WALK_FILENAME)];

                        var separator = new[]
                        {
                            '|'
                        };

                        //
                        // Go thru the separated entries of all serialized audit walk files.
                        //
                        var splits = intrusiveFile.Split(separator);

                        // Read each walk file.
                        foreach (var split in splits)
                        {
                            var match = TrailerRegex.Match(split);

                            if (match.Success)
                            {
                                var parsedTableName = match.Groups["TableName"].Value;

                                // Check if the detected table name is the table we need for this compute.
                                if (parsedTableName.Equals(tableName))
                                {
                                    //
                                    // The intrusive walk file is an XML serialized ObjectDocument.
                                    //
                                   string intrusiveWalkXmlFile = match.Groups["Content"].Value;

                                    ObjectDocument intrusiveWalkTreeClass = null;
                                    try
                                    {
                                        intrusiveWalkTreeClass = (ObjectDocument)(new XmlSerializer(typeof(ObjectDocument)).Deserialize(new System.IO.StringReader(intrusiveWalkXmlFile)));
                                    }
                                    catch (Exception)
                                    {
                                        throw new NotSupportedException("Failed to deserialize walk file");
                                    }

                                    try
                                    {
                                        if ((intrusiveWalkTreeClass.Identifier.type != null) && (intrusiveWalkTreeClass.Identifier.type.ToLower().Equals("dla")))
                                        {
                                            FillEntireColumns(edgeSnmp, ip, datatables[tableName], intrusiveWalkTreeClass, ct);
                                        }
                                        else
                                        {
                                            FillEntireColumns(edgeSnmp, ip, datatables[tableName], intrusiveWalkTreeClass, ct);
                                        }

                                        // Write out the results incase we need to do a manual verification of results.
                                        if (datatables != null)
                                        {
                                            if (datatables.ContainsKey(tableName))
                                            {
                                                if (datatables[tableName] != null)
                                                {
                                                    string auditTablePrettyPrintRepr = PrinterAuditHelpers.DataTableToCsv(datatables[tableName], true);
                                                    Log.Log(LogLevel.Info, "[" + edgeSnmp.IPAddress?.ToString() + "]: WriteSchmeaWalkTable (start) =>    " + split, Array.Empty<object>());
                                                    Log.Log(LogLevel.Info, "[" + edgeSnmp.IPAddress?.ToString() + "]: WriteSchmeaWalkTable (end)   =>    " + tableName, Array.Empty<object>());
                                                    Log.Log(LogLevel.Info, auditTablePrettyPrintRepr, Array.Empty<object>());
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        // Any exception during the walk is ignored; some devices return no data for walk files.
                                    }

                                    break;
                                }
                            }
                        }

                        DateTime walkEndTime = DateTime.Now;
                        Log.Log(LogLevel.Info, string.Format("[" + edgeSnmp.IPAddress?.ToString() + "]: Time consumed to complete the Intrusive Walk is => {1} (completed {0})", walkEndTime.ToString("dddd, dd MMMM yyyy HH:mm:ss"), (DateTime.Now - walkStatTime).ToString()), Array.Empty<object>());
                    }
                }
            }

            return datatables;
        }

        #endregion

        #endregion
    }
}

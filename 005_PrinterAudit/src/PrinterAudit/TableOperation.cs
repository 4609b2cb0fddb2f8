using System;

namespace PrinterAudit
{
    // The collector's rule and walk documents, read as XML: only the members the collector reads.

    /// <summary>
    /// An arithmetic rule over the collected tables: its label names the operation, its children are the operands.
    /// </summary>
    [Serializable]
    public class TableOperation
    {
        public string Label;
        public string tableName;
        public OperationColumn[] Columns;
        public TableOperation[] Children;
    }

    /// <summary>
    /// A column condition of a table rule: the column name and the value(s) it must have.
    /// </summary>
    [Serializable]
    public class OperationColumn
    {
        public string Name;
        public string Value;
    }

    /// <summary>
    /// An intrusive walk file: the seed oid, the value and selected columns, and the walk type.
    /// </summary>
    [Serializable]
    public class ObjectDocument
    {
        public WalkIdentifier Identifier;
    }

    [Serializable]
    public class WalkIdentifier
    {
        public string s;
        public string col;
        public string v;
        public string valueType;
        public string type;
    }
}

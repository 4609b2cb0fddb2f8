/*
 * Scans an SNMP table described by a template such as "1.3.6.{col}.{row}" and reports each cell as
 * ScannedData with Id "col,row". The factory parses a "snmptable;" instruction into the template
 * and an optional column list. Execute then runs one tree scan over the whole table, or one per
 * requested column, and AddResult decodes each response OID back into column and row through the
 * template. Results collect in a TableScannedResults, which also records every column seen.
 */
namespace IXMEBEX.Edge.Engine.Scanning
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Threading.Tasks;

    using IXMEBEX.Edge.Common;
    using IXMEBEX.Edge.Common.Models;
    using IXMEBEX.Edge.Common.Scanning;
    using IXMEBEX.Edge.Engine.Communication;
    using IXMEBEX.Edge.Engine.Models;

    using Lextm.SharpSnmpLib;

    public class SnmpTableScan : SnmpTreeScan
    {
        public SnmpTableScan(IAsyncSnmp snmpSocket, string oidTemplate, SnmpQueuePriority priority = SnmpQueuePriority.Scan)
            : this(snmpSocket, new TemplatedObjectIdentifier(oidTemplate), priority)
        {
        }

        public SnmpTableScan(IAsyncSnmp snmpSocket, TemplatedObjectIdentifier oidTemplate, SnmpQueuePriority priority = SnmpQueuePriority.Scan)
            : base(snmpSocket, priority)
        {
            this.TableOid = oidTemplate;
        }

        public TemplatedObjectIdentifier TableOid { get; }
        
        /// <summary>
        /// Column numbers to read; null or empty reads the whole table under BaseOid.
        /// </summary>
        public uint[] Columns { get; set; }

        public override ObjectIdentifier BaseOid => this.TableOid.BaseOid;

        protected override async Task<IEnumerable<ScannedData>> Execute(SnmpDevice device, CancellationToken cancellationToken)
        {
            var results = new TableScannedResults(this.TableOid, this.Columns);

            // Without columns, one walk under the base OID covers every column; otherwise each
            // column is walked in turn under its column OID, all feeding the same results list.
            if (this.Columns == null || this.Columns.Length == 0)
            {
                await this.ExecuteTreeScan(device.SnmpEndpoint, this.TableOid.BaseOid, r => this.AddResult(results, r), cancellationToken)
                    .ConfigureAwait(false);
            }
            else
            {
                foreach (var column in this.Columns)
                {
                    await this.ExecuteTreeScan(device.SnmpEndpoint, this.TableOid.GetColumnOid(column), r => this.AddResult(results, r), cancellationToken)
                        .ConfigureAwait(false);
                }
            }

            return results;
        }

        protected override void AddResult(List<ScannedData> results, SnmpResult snmpResponse)
        {
            // Responses whose OID does not fit the template are dropped. Against
            // "1.3.6.{col}.{row}", a response OID 1.3.6.3.1 gives Id "3,1" and records column 3.
            if (this.TableOid.TryParseRowCol(snmpResponse.ResponseOid, out var col, out var row))
            {
                (results as TableScannedResults)?.AddColumn(col);
                this.AddResult(results, new ScannedData { Id = $"{col},{row}", Data = snmpResponse.Result, DataType = snmpResponse.ResultType.ToString() });
            }
        }

        /// <summary>
        /// Holds a table OID template as a flat arc list in which the {col} and {row} placeholders
        /// sit as 0 at remembered positions; BaseOid is the arcs before the first placeholder.
        /// </summary>
        public class TemplatedObjectIdentifier
        {
            public const string ColPlaceholder = "{col}";

            public const string RowPlaceholder = "{row}";

            private readonly List<uint> _arcValues; // top.7.6.{col}.{row}

            private int _colIndex = -1;

            private int _rowIndex = -1;

            public TemplatedObjectIdentifier(string input)
            {
                if (string.IsNullOrWhiteSpace(input))
                {
                    throw new ArgumentException("Input was null or whitespace", nameof(input));
                }

                this._arcValues = new List<uint>();

                // Each part adds exactly one arc or throws, so the part index i is also the arc
                // index. For "1.3.6.{col}.{row}" the arcs become 1,3,6,0,0, with column index 3,
                // row index 4 and BaseOid 1.3.6.
                var oidParts = input.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
                for (var i = 0; i < oidParts.Length; i++)
                {
                    if (oidParts[i] == ColPlaceholder)
                    {
                        if (this.BaseOid == null)
                        {
                            this.BaseOid = new ObjectIdentifier(this._arcValues.ToArray());
                        }

                        this._arcValues.Add(0);
                        this._colIndex = i;
                    }
                    else if (oidParts[i] == RowPlaceholder)
                    {
                        if (this.BaseOid == null)
                        {
                            this.BaseOid = new ObjectIdentifier(this._arcValues.ToArray());
                        }

                        this._arcValues.Add(0);
                        this._rowIndex = i;
                    }
                    else
                    {
                        if (uint.TryParse(oidParts[i], out uint intVal))
                        {
                            this._arcValues.Add(intVal);
                        }
                        else
                        {
                            throw new ArgumentException("Cannot parse input, unrecognized value '" + oidParts[i] + "'", nameof(input));
                        }
                    }
                }

                if (this.BaseOid == null)
                {
                    this.BaseOid = new ObjectIdentifier(this._arcValues.ToArray());
                }

                // Both placeholders are required, and the row placeholder must sit after the
                // column one; otherwise the constructor throws ArgumentException.
                if (this._colIndex < 0)
                {
                    throw new ArgumentException("Could not find {col}", nameof(input));
                }

                if (this._rowIndex < 0)
                {
                    throw new ArgumentException("Could not find {row}", nameof(input));
                }

                if (this._rowIndex < this._colIndex)
                {
                    throw new ArgumentException("{col} must come after {row}", nameof(input));
                }
            }

            public ObjectIdentifier BaseOid { get; }

            /// <summary>
            /// Keeps the arcs up to the column position, drops the row and everything after it, and
            /// fills in the column: column 3 of "1.3.6.{col}.{row}" gives 1.3.6.3.
            /// </summary>
            public ObjectIdentifier GetColumnOid(uint columnValue)
            {
                var parts = this._arcValues.Take(this._colIndex + 1).ToArray();
                parts[this._colIndex] = columnValue;
                return new ObjectIdentifier(parts);
            }

            /// <summary>
            /// Fills both placeholders in a copy of the full template; column 3 and row 7 give
            /// 1.3.6.3.7.
            /// </summary>
            public ObjectIdentifier GetRowOid(uint columnValue, uint rowValue)
            {
                var parts = this._arcValues.ToArray();
                parts[this._colIndex] = columnValue;
                parts[this._rowIndex] = rowValue;
                return new ObjectIdentifier(parts);
            }

            /// <summary>
            /// A match needs the BaseOid prefix and exactly as many arcs as the template; fixed
            /// arcs after the first placeholder are not compared. On failure both outputs are 0.
            /// </summary>
            public bool TryParseRowCol(ObjectIdentifier oid, out uint colValue, out uint rowValue)
            {
                var parts = oid.ToNumerical();
                if (!this.BaseOid.PrefixMatches(parts) || parts.Length != this._arcValues.Count)
                {
                    colValue = 0;
                    rowValue = 0;
                    return false;
                }

                colValue = parts[this._colIndex];
                rowValue = parts[this._rowIndex];
                return true;
            }
        }

        /// <summary>
        /// Result list that also tracks the table's columns: requested columns first in their given
        /// order, then each new column seen in a response, appended once.
        /// </summary>
        public class TableScannedResults : List<ScannedData>
        {
            private object _columnsLock = new object();

            public TableScannedResults(TemplatedObjectIdentifier tableOid, uint[] columns)
            {
                this.TableOid = tableOid;

                this._columns = columns?.ToList() ?? new List<uint>();
            }

            private List<uint> _columns { get; }

            public IReadOnlyList<uint> Columns => this._columns;

            public TemplatedObjectIdentifier TableOid { get; }

            public void AddColumn(uint column)
            {
                // The lock makes the check-then-add step atomic, so a column is listed once even
                // if AddColumn runs on several threads.
                lock (this._columnsLock)
                {
                    if (!this._columns.Contains(column))
                    {
                        this._columns.Add(column);
                    }
                }
            }

            public int GetColumnIndex(uint column)
            {
                // Position of the column in Columns, or -1 if it was never requested or seen.
                return this._columns.IndexOf(column);
            }
        }

        public class SnmpTableScanFactory : IScanRunnerFactory
        {
            protected readonly IAsyncSnmp SnmpSocket;

            public SnmpTableScanFactory(IAsyncSnmp snmpSocket)
            {
                this.SnmpSocket = snmpSocket;
            }

            /// <summary>
            /// Matches "snmptable;&lt;template&gt;" followed by optional ";key=value" options, such
            /// as "snmptable;1.3.6.{col}.{row};cols=2,5". key and val are captured together, so
            /// capture i of each group belongs to the same option.
            /// </summary>
            private static readonly Regex ParseRegex = new Regex(@"snmptable;(?<baseoid>\d+(?:\.(?:\d+|{row}|{col}))+)(?:;(?:(?<key>[a-z]+)=(?<val>[^;=]*))?)*", RegexOptions.IgnoreCase);

            public IScanRunner TryParse(string scanInstruction)
            {
                var match = ParseRegex.Match(scanInstruction);
                if (!match.Success)
                {
                    return null;
                }

                var scan = new SnmpTableScan(this.SnmpSocket, match.Groups["baseoid"].Value, SnmpQueuePriority.Scan);

                // Only the cols key is used, compared case-insensitively, and a later cols
                // replaces an earlier one. Each comma-separated value goes through uint.Parse, so
                // an empty or non-numeric entry throws FormatException.
                for (var i = 0; i < match.Groups["key"].Captures.Count; i++)
                {
                    if (match.Groups["key"].Captures[i].Value.ToLowerInvariant() == "cols")
                    {
                        scan.Columns = match.Groups["val"].Captures[i].Value.Split(',').Select(x => uint.Parse(x)).ToArray();
                    }
                }

                return scan;
            }
        }
    }
}

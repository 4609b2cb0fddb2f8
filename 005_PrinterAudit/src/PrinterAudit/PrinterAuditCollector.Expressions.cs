/*
 * Evaluates expression strings and trees of table operations against SNMP data to produce values
 * for a printer audit. Evaluate tries a fixed sequence of regular-expression forms (nested value,
 * split, arithmetic, literal, lookup), returns the result of the first form that matches or null,
 * and sends arithmetic operands back through itself. For table operations, EvaluateOperand routes
 * nodes that have children to EvaluateOperation, which dispatches to the combining methods, and
 * routes leaf nodes to EvaluateReference, which loads named tables before reading a value. The
 * tables dictionary, audit data and field flags are passed by ref down these calls, so tables
 * loaded and values cached on one path are seen by the rest.
 */
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Text.RegularExpressions;
using System.Data;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common;
using IXMEBEX.Edge.Common.Transition;
using IXMEBEX.Edge.Common;

namespace PrinterAudit {
    public sealed partial class PrinterAuditCollector : IDisposable {
        /// <summary>
        /// The order of the pattern checks decides which form wins when an expression matches more
        /// than one. A null result means no value. The arithmetic branch uses that to tell a
        /// missing operand from zero. Only top-level reads carry the field; nested arithmetic
        /// operands are evaluated with a null field.
        /// </summary>
        private object Evaluate(string expression, IOnsiteSnmp snmp, string address, Hashtable values, int timeout, AuditField? field, ref Dictionary<string, DataTable> tables, ref PrinterAuditData auditData, ref Dictionary<AuditField, bool> fieldFlags, string[] tableNames, CancellationToken cancellationToken) {
            // Trimming first keeps stray whitespace, including whitespace around operand captures
            // passed back in by the arithmetic branch, from affecting the pattern matches below.
            expression = expression.Trim();
            // Evaluate nested value expression.
            Match match = NestedValuePattern.Match(expression);
            if (match.Success) {
                // The whole expression, not a captured group, is handed to ReadOidValue.
                return ReadOidValue(expression, snmp, address, values, timeout, field, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            }
            // Evaluate split expression.
            match = OidTableRegex.Match(expression);
            if (match.Success) {
                // The result is read with an as-cast, so a non-string result becomes null and the
                // branch returns null.
                string value = ReadOidValue(match.Groups[EncodedStrings.DecodeString(4393)].Value, snmp, address, values, timeout, field, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken) as string;
                if (value == null || value.Length == 0) {
                    return null;
                }
                // The check ignores case, but the replacement upper-cases the whole value, so the
                // split parts and the filter comparison below see upper-case text.
                if (value.ToUpper().Contains(EncodedStrings.DecodeString(4404))) {
                    value = value.ToUpper().Replace(EncodedStrings.DecodeString(4404), EncodedStrings.DecodeString(4433));
                }
                string indexText = match.Groups[EncodedStrings.DecodeString(4462)].Value;
                string[] parts = Regex.Split(value, EncodedStrings.DecodeString(4473));
                int start;
                // An integer index joins parts from that position onward. Start and count must
                // fall within parts, because string.Join throws otherwise.
                if (int.TryParse(indexText, out start)) {
                    int count;
                    if (match.Groups[EncodedStrings.DecodeString(4490)].Success) {
                        // When the optional group matched, the join runs to the end of the array.
                        // For example, 5 parts with start 2 give count 3, which joins parts 2 to
                        // 4.
                        count = parts.Length - start;
                    }
                    else {
                        count = EmbeddedData.ReadInt32(1439);
                    }
                    string joined = string.Join(EncodedStrings.DecodeString(4503), parts, start, count).Trim();
                    // A joined result that is empty after trimming falls through to the final
                    // null.
                    if (!string.IsNullOrEmpty(joined)) {
                        return joined;
                    }
                }
                else if (match.Groups[EncodedStrings.DecodeString(4490)].Success) {
                    // When the index text is not an integer, the optional group acts as a filter.
                    // A numeric filter needs parts to have more entries than its value before a
                    // part is returned.
                    string filter = match.Groups[EncodedStrings.DecodeString(4490)].Value;
                    if (!string.IsNullOrEmpty(filter)) {
                        int position;
                        if (!int.TryParse(filter, out position)) {
                            // Parts are scanned in split order and the first one containing the
                            // filter wins. string.Contains compares ordinally, so the comparison
                            // is case-sensitive.
                            foreach (string part in parts) {
                                if (part.Contains(filter)) {
                                    return part;
                                }
                            }
                        }
                        else if (parts.Length > position) {
                            return parts[EmbeddedData.ReadInt32(1455)];
                        }
                    }
                }
                return null;
            }
            // Evaluate mathematical expression.
            match = ArithmeticPattern.Match(expression);
            if (match.Success) {
                // hasValue records whether any term produced a value. The running total starts
                // from a stored constant, and the first term is added to it only when it is not
                // null.
                bool hasValue = EmbeddedData.ReadInt32(1459) != 0;
                double total = EmbeddedData.ReadDouble(1463);
                object first = Evaluate(match.Groups[EncodedStrings.DecodeString(4506)].Value, snmp, address, values, timeout, null, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
                if (first != null) {
                    hasValue = EmbeddedData.ReadInt32(1471) != 0;
                    total += Convert.ToDouble(first);
                }
                // Operators and operands are parallel captures. The i-th operator applies the i-th
                // operand to the running total strictly left to right, with no precedence, so a op
                // b op c computes ((a op b) op c).
                CaptureCollection operators = match.Groups[EncodedStrings.DecodeString(4517)].Captures;
                CaptureCollection operands = match.Groups[EncodedStrings.DecodeString(4524)].Captures;
                for (int i = EmbeddedData.ReadInt32(1475); i < operators.Count; i += EmbeddedData.ReadInt32(1483)) {
                    object operand = Evaluate(operands[i].Value, snmp, address, values, timeout, null, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
                    // For the operator that EvaluateOperation maps to SubtractOids, a missing
                    // operand or a missing running value makes the whole expression null. For the
                    // other operators a null operand is simply skipped.
                    if (operators[i].Value == EncodedStrings.DecodeString(6)) {
                        if (!hasValue || operand == null) {
                            return null;
                        }
                    }
                    if (operand != null) {
                        hasValue = EmbeddedData.ReadInt32(1479) != 0;
                        // Operand value.
                        double operandValue = Convert.ToDouble(operand);
                        // Operation.
                        if (operators[i].Value == EncodedStrings.DecodeString(4537)) {
                            total += operandValue;
                        }
                        else if (operators[i].Value == EncodedStrings.DecodeString(6)) {
                            total -= operandValue;
                        }
                        else if (operators[i].Value == EncodedStrings.DecodeString(4540)) {
                            total *= operandValue;
                        }
                        else {
                            total /= operandValue;
                        }
                    }
                }
                if (hasValue) {
                    // The total is returned as a boxed double only if at least one term supplied a
                    // value.
                    return total;
                }
                return null;
            }
            // Evaluate literal expression.
            match = LiteralPattern.Match(expression);
            if (match.Success) {
                // Returns a slice of the matched text, not the whole expression. The slice starts
                // at one stored offset and its length is cut by another stored count.
                return match.Value.Substring(EmbeddedData.ReadInt32(1487), match.Value.Length - EmbeddedData.ReadInt32(1491));
            }
            // Evaluate lookup expression.
            match = CounterOidRegex.Match(expression);
            if (match.Success) {
                CaptureCollection keys = match.Groups[EncodedStrings.DecodeString(4543)].Captures;
                // The direct cast throws InvalidCastException if ReadOidValue returns a non-string
                // object.
                string text = (string)ReadOidValue(match.Groups[EncodedStrings.DecodeString(4393)].Value, snmp, address, values, timeout, field, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
                if (!string.IsNullOrEmpty(text)) {
                    // The text is split into entries, and each entry into a pair. A pair of the
                    // expected length is a match when its trimmed key side equals any captured
                    // key. The other side is returned untrimmed, and the first matching entry
                    // wins.
                    string[] entries = text.Split((char)EmbeddedData.ReadInt32(1503));
                    foreach (string entry in entries) {
                        string[] pair = entry.Split((char)EmbeddedData.ReadInt32(1519));
                        if (pair.Length == EmbeddedData.ReadInt32(1523)) {
                            foreach (Capture key in keys) {
                                if (key.Value == pair[EmbeddedData.ReadInt32(1527)].Trim()) {
                                    return pair[EmbeddedData.ReadInt32(1531)];
                                }
                            }
                        }
                    }
                }
                return null;
            }
            // An expression that matches none of the forms yields null.
            return null;
        }
    
        private object EvaluateOperand(IOnsiteSnmp snmp, string address, int timeout, TableOperation operation, ref Dictionary<string, DataTable> tables, ref PrinterAuditData auditData, ref Dictionary<AuditField, bool> fieldFlags, string[] tableNames, CancellationToken cancellationToken) {
            // A null Children array and an empty one are both treated as a leaf reference.
            if (operation.Children != null) {
                if (operation.Children.Length != 0) {
                    return EvaluateOperation(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
                }
            }
            return EvaluateReference(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
        }
        
        private object EvaluateReference(IOnsiteSnmp snmp, string address, int timeout, TableOperation operation, ref Dictionary<string, DataTable> tables, ref PrinterAuditData auditData, ref Dictionary<AuditField, bool> fieldFlags, string[] tableNames, CancellationToken cancellationToken) {
            string tableName = operation.tableName;
            if (!string.IsNullOrEmpty(tableName)) {
                // The LoadTables result is assigned back to the ref parameter so the caller keeps
                // any newly loaded tables. This happens only when the operation names a table.
                tables = LoadTables(snmp, address, ref tables, tableNames, tableName, cancellationToken);
            }
            // Both label prefixes are checked before the fixed-position operation code is read, so
            // these references never reach the dispatch below.
            if (operation.Label.StartsWith(EncodedStrings.DecodeString(4552))) {
                return ReadCachedAuditField(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            }
            if (operation.Label.StartsWith(EncodedStrings.DecodeString(4561))) {
                return ReadOptionalField(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            }
            // Obtain operation.
            string operationName = operation.Label.Substring(EmbeddedData.ReadInt32(1539), EmbeddedData.ReadInt32(1543));
            if (operationName == EncodedStrings.DecodeString(4537)) {
                return GetTableNumber(operation, tables, tableName);
            }
            else if (operationName == EncodedStrings.DecodeString(4570)) {
                return GetTableValue(operation, tables, tableName);
            }
            // Unknown leaf codes throw, unlike EvaluateOperation, which returns null for an
            // unknown code.
            throw new NotImplementedException(string.Format(EncodedStrings.DecodeString(4573), operation.Label));
        }    

        private object EvaluateOperation(IOnsiteSnmp snmp, string address, int timeout, TableOperation operation, ref Dictionary<string, DataTable> tables, ref PrinterAuditData auditData, ref Dictionary<AuditField, bool> fieldFlags, string[] tableNames, CancellationToken cancellationToken) {
            // Reads the same kind of fixed-position code as EvaluateReference and maps it to one
            // of the four combining methods.
            string operationName = operation.Label.Substring(EmbeddedData.ReadInt32(1547), EmbeddedData.ReadInt32(1551));
            if (operationName == EncodedStrings.DecodeString(6)) {
                return SubtractOids(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            }
            else if (operationName == EncodedStrings.DecodeString(4537)) {
                return SumOids(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            }
            else if (operationName == EncodedStrings.DecodeString(4646)) {
                return Divide(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            }
            else if (operationName == EncodedStrings.DecodeString(4540)) {
                return Multiply(snmp, address, timeout, operation, ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            }
            return null;
        }
        
        private object Divide(IOnsiteSnmp snmp, string address, int timeout, TableOperation operation, ref Dictionary<string, DataTable> tables, ref PrinterAuditData auditData, ref Dictionary<AuditField, bool> fieldFlags, string[] tableNames, CancellationToken cancellationToken) {
            // The first child is the dividend, and a null dividend propagates as null.
            // double.Parse and TryParse use the current culture, so the decimal separator follows
            // the thread's culture.
            object dividendValue = EvaluateOperand(snmp, address, timeout, operation.Children[EmbeddedData.ReadInt32(1555)], ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            if (dividendValue == null) {
                return null;
            }
            double dividend = double.Parse(dividendValue.ToString());
            // With the stored child count, the second child is the divisor. A null, unparsable or
            // excluded divisor gives null. Otherwise the divisor is parsed from the label after a
            // stored offset.
            if (operation.Children.Length == EmbeddedData.ReadInt32(1559)) {
                object divisorValue = EvaluateOperand(snmp, address, timeout, operation.Children[EmbeddedData.ReadInt32(1563)], ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
                double divisor = 0;
                if (divisorValue != null) {
                    if (double.TryParse(divisorValue.ToString(), out divisor)) {
                        if (divisor != EmbeddedData.ReadDouble(1575)) {
                            return dividend / divisor;
                        }
                    }
                }
            }
            else {
                double factor = 0;
                if (double.TryParse(operation.Label.Substring(EmbeddedData.ReadInt32(1591)), out factor)) {
                    return dividend / factor;
                }
            }
            return null;
        }
        
        /// <summary>
        /// Only the first child is evaluated. The factor is an integer parsed from the label's
        /// suffix, and a non-integer suffix gives null. For example, operand 2.5 with factor 4
        /// returns 10.0.
        /// </summary>
        private object Multiply(IOnsiteSnmp snmp, string address, int timeout, TableOperation operation, ref Dictionary<string, DataTable> tables, ref PrinterAuditData auditData, ref Dictionary<AuditField, bool> fieldFlags, string[] tableNames, CancellationToken cancellationToken) {
            object operandValue = EvaluateOperand(snmp, address, timeout, operation.Children[EmbeddedData.ReadInt32(1595)], ref tables, ref auditData, ref fieldFlags, tableNames, cancellationToken);
            if (operandValue == null) {
                return null;
            }
            double operand = double.Parse(operandValue.ToString());
            int factor = 0;
            if (int.TryParse(operation.Label.Substring(EmbeddedData.ReadInt32(1603)), out factor)) {
                return operand * factor;
            }
            return null;
        }
    }
}

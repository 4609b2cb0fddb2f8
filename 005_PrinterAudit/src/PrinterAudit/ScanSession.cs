/*
 * Holds a list of names with an offset and a limit; the constructor keeps the caller's list
 * reference rather than copying it, so edits through either are shared.
 */
using System.Collections.Generic;

namespace PrinterAudit
{
    class ScanSession
    {
        List<string> names;
        int offset;
        int limit;
        public ScanSession(List<string> names, int offset, int limit)
        {
            this.names = names;
            this.offset = offset;
            this.limit = limit;
        }
        public List<string> Names { get => names; set => names = value; }
        public int Offset { get => offset; set => offset = value; }
        public int Limit { get => limit; set => limit = value; }
    }
}

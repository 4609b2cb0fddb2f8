/*
 * Registers an NLog layout renderer named memoryusage that writes the process working set and the
 * managed heap size, both in megabytes, into each log line.
 */
using System;
using System.Diagnostics;
using System.Text;
using NLog;
using NLog.LayoutRenderers;

namespace IXMEBEX.Edge.Engine.Helpers
{
    [LayoutRenderer("memoryusage")]
    public class MemoryUsageLayoutRenderer : LayoutRenderer
    {
        public MemoryUsageLayoutRenderer()
        {
        }

        protected override void Append(StringBuilder builder, LogEventInfo logEvent)
        {
            // Integer division truncates, so 157,286,400 bytes gives 150, which the n1 format
            // prints as 150.0.
            var workingSetMB = Process.GetCurrentProcess().WorkingSet64 / 1024 / 1024;
            var managedMemoryMB = GC.GetTotalMemory(false) / 1024 / 1024;

            builder.Append(string.Format("{0:n1}MB / Managed Memory usage {1:n1}MB", workingSetMB, managedMemoryMB));
        }
    }
}

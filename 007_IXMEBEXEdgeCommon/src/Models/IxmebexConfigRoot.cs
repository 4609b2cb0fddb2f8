using System;
using System.Linq;

namespace IXMEBEX.Edge.Common.Models
{
    public enum LogLevelWrapper { Trace, Debug, Info, Warn, Error, Fatal, Off }

    /// <summary>
    /// The engine settings the hub sends with UpdateConfigRoot; a value left null keeps the local one.
    /// </summary>
    public class IxmebexConfigRoot
    {
        public int? SnmpTimeout { get; set; }
        public int? SnmpRetries { get; set; }
        public int? DnsTimeout { get; set; }
        public int? DisconnectedDeviceGracePeriod { get; set; }
        public int? RegistryInterval { get; set; }
        public int? SnmpMaxConcurrent { get; set; }
        public int? SnmpMaxPerTarget { get; set; }
        public bool? Trace { get; set; }
        public bool? Debug { get; set; }
        public LogLevelWrapper? SnmpLogLevel { get; set; }
        public int? LogStatsInterval { get; set; }
        public int? MaxArchivedLogs { get; set; }
        public bool? MemoryLogging { get; set; }
        public int? ServerPingInterval { get; set; }
        public int? MaxScansInProgress { get; set; }

        /// <summary>One line per value that is set.</summary>
        public string ToDisplaySummary() => string.Join(Environment.NewLine,
            GetType().GetProperties().Select(p => (p.Name, Value: p.GetValue(this))).Where(x => x.Value != null).Select(x => $"{x.Name}: {x.Value}"));
    }

    /// <summary>The heartbeat the engine sends to the hub.</summary>
    public class EdgeHeartbeatPacket
    {
        public DateTimeOffset CurrentTime { get; set; }
        public int ServerPingInterval { get; set; }
    }
}

using Lextm.SharpSnmpLib.Messaging;

namespace IXMEBEX.Edge.Common.Communication
{
    /// <summary>An SNMPv3 request the agent answered with a report (unknown user, wrong digest, wrong context, …).</summary>
    public class SnmpV3Exception : SnmpException
    {
        public SnmpV3Exception(string message, ReportMessage report) : base(message)
        {
            Report = report;
        }

        public ReportMessage Report { get; }
    }
}

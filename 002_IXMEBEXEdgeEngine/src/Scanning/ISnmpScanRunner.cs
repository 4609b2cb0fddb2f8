using IXMEBEX.Edge.Engine.Communication;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public interface ISnmpScanRunner
    {
        SnmpQueuePriority Priority { get; set; }
    }
}

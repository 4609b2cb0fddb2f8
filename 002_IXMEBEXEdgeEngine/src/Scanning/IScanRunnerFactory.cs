using IXMEBEX.Edge.Common.Scanning;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public interface IScanRunnerFactory
    {
        IScanRunner TryParse(string scanInstruction);
    }
}

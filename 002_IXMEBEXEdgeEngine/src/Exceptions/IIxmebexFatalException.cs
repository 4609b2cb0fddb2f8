using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.Exceptions
{
    public interface IIxmebexFatalException
    {
        string Message { get; }

        ExitCode ExitCode { get; }

        bool ReportToRegistry { get; }
    }
}

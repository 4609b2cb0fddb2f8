using System;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.Exceptions
{
    /// <summary>The config file cannot be found, opened or created.</summary>
    public class IxmebexConfigLoadException : Exception, IIxmebexFatalException
    {
        public IxmebexConfigLoadException(string message, ExitCode exitCode, Exception innerException = null)
            : base(message, innerException)
        {
            ExitCode = exitCode;
        }

        public ExitCode ExitCode { get; }

        public bool ReportToRegistry => true;
    }

    /// <summary>This host cannot give an EdgeId.</summary>
    public class CannotGenerateEdgeIdException : IxmebexConfigLoadException
    {
        public CannotGenerateEdgeIdException(string message, Exception innerException = null)
            : base(message, ExitCode.ConfigFileEdgeIdGenerateFailed, innerException)
        {
        }
    }

    /// <summary>The EdgeId this host gives differs from the one the config file holds.</summary>
    public class EdgeIdMismatchException : IxmebexConfigLoadException
    {
        public EdgeIdMismatchException(string message)
            : base(message, ExitCode.ConfigFileEdgeIdMismatch)
        {
        }
    }
}

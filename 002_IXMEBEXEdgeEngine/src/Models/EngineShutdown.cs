using System;
using IXMEBEX.Edge.Engine.Helpers;

namespace IXMEBEX.Edge.Engine.Models
{
    /// <summary>A request, published on the bus or handed to EdgeEngine.EndProcess, to stop the engine and exit with <see cref="ExitCode"/>.</summary>
    public class EngineShutdown
    {
        public EngineShutdown(string msg, string source, ExitCode exitCode, TimeSpan delay)
        {
            Reason = msg;
            Source = source;
            ExitCode = exitCode;
            Delay = delay;
        }

        public EngineShutdown(string msg, ExitCode exitCode, TimeSpan delay) : this(msg, null, exitCode, delay)
        {
        }

        public string Reason { get; }
        public string Source { get; }
        public ExitCode ExitCode { get; }
        public TimeSpan Delay { get; }

        public bool IsValid => !string.IsNullOrWhiteSpace(Reason);

        public override string ToString() => $"{Reason} ({Source ?? "engine"}, exit {ExitCode.ToDisplayString()})";
    }
}

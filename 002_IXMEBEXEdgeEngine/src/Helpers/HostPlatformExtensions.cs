/*
 * Formats an exit code as hex of at least two digits, decimal and name, e.g. 0x0A (10, Name) for
 * value 10.
 */
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class HostPlatformExtensions
    {
        public static string ToDisplayString(this ExitCode exitCode)
        {
            return "0x" + ((int)exitCode).ToString("X2") + " (" + (int)exitCode + ", " + exitCode.ToString() + ")";
        }
    }
}

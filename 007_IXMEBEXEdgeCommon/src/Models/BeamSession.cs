/*
 * Base for remote session requests; each instance gets a new RequestId hashed from a fresh GUID,
 * plus default session and inactivity limits.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public abstract class BeamSession
    {
        public string RequestId { get; set; } = System.Guid.NewGuid().ToByteArray().ToSHA256(HashExtensions.OutputFormat.Base36Padded);

        public string RDAServer { get; set; }

        public int SessionLimit { get; set; } = 7200; // 2 hours

        public int InactivityTimeout { get; set; } = 1200;
    }
}

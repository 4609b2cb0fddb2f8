namespace IXMEBEX.Edge.Common.Models
{
    /// <summary>
    /// The HP JAM connector status the hub hears (Handshake.JamcStatus, UpdateHpJamStatus): Installed once this IXMEBEX
    /// holds the connector's API key, and the connector's own state where it answered (null where it did not).
    /// </summary>
    public class HpJamcStatus
    {
        public HpJamcInstallStatus InstallStatus { get; set; }
        public HpJamcState State { get; set; }
    }
}

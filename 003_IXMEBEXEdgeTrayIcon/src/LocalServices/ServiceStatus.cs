/*
 * A Windows service's state as WMI's Win32_Service reports it.
 */
namespace IXMEBEX.Edge.TrayIcon.LocalServices
{
    public class ServiceStatus
    {
        public string Status { get; set; }
        public string State { get; set; }
        public bool AcceptStart { get; set; }
        public bool AcceptPause { get; set; }
        public bool AcceptStop { get; set; }
        public string PathName { get; set; }
        public uint ProcessId { get; set; }
        public bool Started { get; set; }
        public uint ServiceSpecificExitCode { get; set; }
    }
}

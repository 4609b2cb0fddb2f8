/*
 * Carries a service's state before and after one observed change.
 */
using System.Management;

namespace IXMEBEX.Edge.TrayIcon.LocalServices
{
    public class ServiceStatusChanged
    {
        public ServiceStatus Old { get; set; }
        public ServiceStatus Current { get; set; }
    }
}

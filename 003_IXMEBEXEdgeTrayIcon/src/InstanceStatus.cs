/*
 * Carries the result of one status refresh, which the refresh methods fill in and then copy onto
 * the tray menu items; a null start or stop flag hides that service button.
 */
using System;

namespace IXMEBEX.Edge.TrayIcon
{
    public class InstanceStatus
    {
        public string OverallStatus { get; set; }
        public bool OverallStatusLinkEnabled { get; set; } = true;
        public bool ViewLogsEnabled { get; set; } = true;

        public string ActivationPin { get; set; }
        public Uri ServerConfigUrl { get; set; }
        public bool? AcceptServiceStart { get; set; }
        public bool? AcceptServiceStop { get; set; }
    }
}

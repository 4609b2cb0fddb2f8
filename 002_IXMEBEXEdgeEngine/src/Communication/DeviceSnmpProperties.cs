/*
 * Groups a device's SNMP settings, its network target and its system name, and formats all three
 * on one line for logging.
 */
using System.Net;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Engine.Communication
{
    public class DeviceSnmpProperties
    {
        public SnmpProperties Properties { get; set; }
        public IPEndPoint Target { get; set; }
        public string SysName { get; set; }

        public override string ToString()
        {
            return $"{Target}; {Properties}; SysName={SysName}";
        }
    }
}

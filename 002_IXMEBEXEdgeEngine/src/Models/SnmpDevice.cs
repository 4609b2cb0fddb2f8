/*
 * SNMP network device whose identity is taken from the SnmpEndpoint given at construction. Key,
 * Endpoint and SnmpProperties are read from that endpoint each time they are used. The display
 * name comes from DiscoveryInfo, which is assigned after construction, together with the walk
 * criteria.
 */
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Models;
using System;
using System.Net;

namespace IXMEBEX.Edge.Engine.Models
{
    public class SnmpDevice : NetworkDevice
    {
        /// <summary>
        /// Construct an SNMP device.
        /// </summary>
        [Obsolete("Use SnmpDevice(SnmpEndpoint)")]
        public SnmpDevice(IPAddress ipAddress, ISnmpProperties snmpProperties)
            : this(SnmpEndpoint.CreateFromProperties(ipAddress, snmpProperties))
        { }

        /// <summary>
        /// Construct an SNMP device.
        /// </summary>
        public SnmpDevice(SnmpEndpoint snmpEndpoint)
        {
            SnmpEndpoint = snmpEndpoint;
        }

        public override string ToString()
        {
            if (ServerDeviceId == null)
            {
                return Key;
            }
            else
            {
                return Key + " (" + ServerDeviceId + ")";
            }
        }

        /// <summary>
        /// Includes IP and port. Useful as unique key.
        /// </summary>
        public override string Key => this.SnmpEndpoint.Target.ToString();

        /// <summary>
        /// Stays null until DiscoveryInfo has been assigned.
        /// </summary>
        public override string Name => DiscoveryInfo?.HrDeviceDescr;

        [Obsolete("Use Endpoint or Key instead")]
        public IPAddress IpAddress => SnmpEndpoint.Target.Address;

        public override IPEndPoint Endpoint => SnmpEndpoint.Target;

        /// <summary>
        /// Settable, so discovery results can be attached after the device is created.
        /// </summary>
        public DiscoveredSnmpDetails DiscoveryInfo { get; set; }

        public MibWalkCriteria WalkCriteria { get; set; }

        public SnmpEndpoint SnmpEndpoint { get; }

        public ISnmpProperties SnmpProperties => SnmpEndpoint.SnmpProperties;
    }
}

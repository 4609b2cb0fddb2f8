/*
 * SNMP scan target list built on Endpoints<string>, to which hosts and interval are passed.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class ScanRange : Endpoints<string>
    {
        /// <summary>
        /// The shorter constructors chain down with defaults: TimeSpanExtensions.Minutes(30) as
        /// interval, then a single V1Public SNMP setting.
        /// </summary>
        public ScanRange(string[] hosts) : this(hosts, TimeSpanExtensions.Minutes(30))
        {
        }

        public ScanRange(string[] hosts, TimeSpan interval)
            : this(hosts, interval, new[] { Models.SnmpProperties.V1Public })
        {
        }

        public ScanRange(string[] hosts, TimeSpan interval, SnmpProperties[] snmpProperties)
            : base(hosts, interval)
        {
            SnmpProperties = snmpProperties;
        }

        public ScanRange()
        {

        }

        public SnmpProperties[] SnmpProperties { get; set; }
    }
}

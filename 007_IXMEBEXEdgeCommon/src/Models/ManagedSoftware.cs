/*
 * Describes one installed software item by host id, type, name, version and UninstallString.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class ManagedSoftware
    {
        public int HostIxmebexId { get; set; }
        public string Type { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        public string UninstallString { get; set; }
    }

    
}

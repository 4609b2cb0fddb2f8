/*
 * Six independent flags, each selecting one group of MIB data to include in a walk.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class MibWalkCriteria
    {
        public bool SysDescription { get; set; }
        public bool InterfaceTable { get; set; }
        public bool Localization { get; set; }
        public bool MarkerLifeCount { get; set; }
        public bool MarkerSupplies { get; set; }
        public bool PrivateMib { get; set; }
    }
}

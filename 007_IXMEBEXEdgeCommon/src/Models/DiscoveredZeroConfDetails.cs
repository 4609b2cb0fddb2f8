/*
 * Plain holder for four text values describing a discovered device, with no logic of its own.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class DiscoveredZeroConfDetails
    {
        public string UsbManufacturer { get; set; }
        public string UsbModel { get; set; }
        public string Product { get; set; }
        public string Ty { get; set; }
    }
}

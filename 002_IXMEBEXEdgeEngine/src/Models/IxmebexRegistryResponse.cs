/*
 * Holds activation and hub URL lists as public fields, both null until assigned.
 */
using System.Collections.Generic;

namespace IXMEBEX.Edge.Engine.Models
{
    public class IxmebexRegistryResponse
    {
        public IEnumerable<string> ActivateUrls;
        public IEnumerable<string> HubUrls;

        public IxmebexRegistryResponse()
        {
        }
    }
}

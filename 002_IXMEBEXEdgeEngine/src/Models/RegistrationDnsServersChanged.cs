/*
 * Lists primary and fallback DNS server endpoints as public fields, null until set.
 */
using System.Collections.Generic;
using System.Net;

namespace IXMEBEX.Edge.Engine.Models
{
    public class RegistrationDnsServersChanged
    {
        public IEnumerable<IPEndPoint> Primary;
        public IEnumerable<IPEndPoint> Fallback;
    }
}

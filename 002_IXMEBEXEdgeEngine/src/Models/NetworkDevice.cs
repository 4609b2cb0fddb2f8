/*
 * Base for devices that must expose an IP endpoint.
 */
using IXMEBEX.Edge.Common.Models;
using System.Net;

namespace IXMEBEX.Edge.Engine.Models
{
    public abstract class NetworkDevice : Device
    {
        public abstract IPEndPoint Endpoint { get; }
    }
}

using System;

namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Represents content that is to be used as a body to a previously
    /// established <see cref="LoadUrlResponseHeader"/>.
    /// </summary>
    public class LoadUrlResponseContent : LoadUrlResponse
    {
        public ArraySegment<byte>? Content { get; set; }
    }
}

using System;

namespace RemoteDeviceAdmin.Common
{
    public class ConnectionHandshakeResponse
    {
        /// <summary>
        /// URL that may be used to connect to the service through StackHeaven. This should be
        /// displayed to a user that is attempting to access StackHeaven.
        /// </summary>
        /// <example>
        /// If the service is running on device "DeviceService" and plans to serve a user as
        /// "User", this Uri will look like https://User-DeviceService.example.com.
        /// </example>
        public Uri PublicUrl { get; set; }

        /// <summary>
        /// An identifier that can be used to specify the session.
        /// </summary>
        public string SubdomainIdentifier { get; set; }
    }
}

namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Instructs StackHeaven to issue an HTTP redirect using the given configuration.
    /// </summary>
    public class RedirectTarget
    {
        /// <summary>
        /// Override the target port number. Use <code>null</code> to use default ports (443/80), or -1 to use the same port as the original HTTP request.
        /// </summary>
        public int? Port { get; set; }
        
        /// <summary>
        /// URL scheme to use. Use <code>null</code> to use the same as the original request.
        /// </summary>
        public string Scheme { get; set; }
    }
}

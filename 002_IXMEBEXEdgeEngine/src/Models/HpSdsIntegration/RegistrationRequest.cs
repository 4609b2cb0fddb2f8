/*
 * Request data for a registration: a registration key, an ISV API key and proxy settings that are
 * switched on by two flags.
 */
namespace IXMEBEX.Edge.Engine.Models.HpSdsIntegration
{
    public class RegistrationRequest
    {
        public string RegistrationKey { get; set; }

        public string IsvApiKey { get; set; }

        public bool UseProxy { get; set; }

        public string ProxyHost { get; set; }

        /// <summary>
        /// Nullable, so the port can be left unset.
        /// </summary>
        public int? ProxyPort { get; set; }

        public bool UseProxyCredentials { get; set; }

        public string ProxyUserName { get; set; }

        public string ProxyPassword { get; set; }
    }
}

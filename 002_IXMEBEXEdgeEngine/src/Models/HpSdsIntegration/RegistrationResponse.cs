/*
 * Response data holding the API key returned by a registration.
 */
namespace IXMEBEX.Edge.Engine.Models.HpSdsIntegration
{
    public class RegistrationResponse
    {
        public string ApiKey { get; set; }
    }
}

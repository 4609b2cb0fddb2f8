/*
 * Registers with a local connector service and reads its upgrade versions and state, all over one
 * shared HttpClient. RegisterAsync posts the registration request and keeps the returned API key
 * in JamcApiKey. Before the upgrade-versions call, SetupAuth puts that key in the X-API-KEY
 * default header. The key can also be supplied through the constructor instead of registering.
 * Every method throws on a non-success status rather than returning null.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Threading.Tasks;
using System.Web;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Models.HpSdsIntegration;
using Newtonsoft.Json.Serialization;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class HpJamConnectorClient : IDisposable
    {
        private const string IsvApiKey = "YOUR_ISV_API_KEY";

        private readonly HttpClient _client = new HttpClient();
        private readonly JsonMediaTypeFormatter _formatter;

        /// <summary>
        /// Chains to the parameterless constructor first, so the client and formatter are
        /// configured before the key is stored.
        /// </summary>
        public HpJamConnectorClient(string jamcApiKey)
            :this()
        {
            JamcApiKey = jamcApiKey;
        }

        public HpJamConnectorClient()
        {
            string baseAddress = "http://localhost:12350/api/";
            _client.Timeout = TimeSpan.FromSeconds(30);
            _client.BaseAddress = new Uri(baseAddress);


            _formatter = new JsonMediaTypeFormatter();
            // Request bodies are sent with camel-cased property names, so RegistrationKey goes out
            // as registrationKey.
            _formatter.SerializerSettings.ContractResolver = new CamelCasePropertyNamesContractResolver();
        }

        private string JamcApiKey
        {
            get;
            set;
        }

        public async Task<RegistrationResponse> RegisterAsync(string registrationKey, IWebProxy proxy)
        {
            
            //The requesting IP Address is not being sent to the HP Jamc service because our requests are always coming from the same machine.
            var proxyObj = proxy as WebProxy;
            RegistrationRequest request = new RegistrationRequest
            {
                RegistrationKey = registrationKey,
                IsvApiKey = IsvApiKey
            };
            
            // Only a WebProxy supplies proxy settings; any other IWebProxy, or null, leaves the
            // proxy fields unset and UseProxy false.
            if (proxyObj?.Address != null) // Mono's default proxy is a WebProxy without an address
            {
                request.ProxyHost = proxyObj.Address.Host;
                request.ProxyPort = proxyObj.Address.Port;
                request.UseProxy = true;

                NetworkCredential credentials = proxyObj.Credentials as NetworkCredential;
                if (credentials != null)
                {
                    request.ProxyUserName = credentials.UserName;
                    request.ProxyPassword = credentials.Password;
                    request.UseProxyCredentials = true;
                }
            }
            
            var response = await _client.PostAsync("settings/isv", request, _formatter);
            if (response.IsSuccessStatusCode)
            {
                RegistrationResponse result = await response.Content.ReadAsAsync<RegistrationResponse>();
                JamcApiKey = result.ApiKey;

                return result;
            }

            // A 400 reply is reported as ArgumentException carrying the response body, while any
            // other failure becomes HttpException with the status code.
            if (response.StatusCode == HttpStatusCode.BadRequest)
            {
                object responseObj = await response.Content.ReadAsAsync<object>();
                throw new ArgumentException(String.Format("The registration key provided({0}) has already been used. Message: {1}", registrationKey, responseObj));
            }

            throw new HttpException((int)response.StatusCode, response.ReasonPhrase);

        }

        public async Task<string> GetAvailableUpgradeVersionsAsync()
        {
            SetupAuth();
            var response = await _client.GetAsync("UpgradeVersions");
            if (response.IsSuccessStatusCode)
            {
                var content = await response.Content.ReadAsStringAsync();
                return content;
            }

            throw new HttpException((int)response.StatusCode, response.ReasonPhrase);
        }

        public async Task<HpJamcState> GetJamcStatusAsync()
        {

            // SetupAuth is not called here, so this request carries whatever X-API-KEY header an
            // earlier upgrade-versions call left in the default headers.
            var response = await _client.GetAsync("state");
            if (response.IsSuccessStatusCode)
            {
                HpJamcState content = await response.Content.ReadAsAsync<HpJamcState>();
                return content;
            }

            throw new HttpException((int)response.StatusCode, response.ReasonPhrase);
        }


        private void SetupAuth()
        {
            var headers = _client.DefaultRequestHeaders;
            // Add appends rather than replaces, so the old value is removed first; a blank key
            // leaves no header at all.
            if (headers.Contains("X-API-KEY"))
            {
                headers.Remove("X-API-KEY");
            }
            if (!String.IsNullOrWhiteSpace(JamcApiKey))
            {
                headers.Add("X-API-KEY", JamcApiKey);
            }
        }

        public void Dispose()
        {
            _client?.Dispose();
        }
    }
}

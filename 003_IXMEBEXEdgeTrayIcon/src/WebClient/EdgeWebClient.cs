/*
 * Wraps an HttpClient bound to one base address that asks for JSON and reads the status, config
 * and host-info endpoints. Each call sends a GET, reads the body as a string and deserialises it
 * with Json.NET into the requested model.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Models.Web;
using Newtonsoft.Json;

namespace IXMEBEX.Edge.TrayIcon.WebClient
{
    public class EdgeWebClient : IDisposable {
        public EdgeWebClient(Uri baseAddress) {
            Client = new HttpClient {
                                        BaseAddress
                                            = baseAddress
                                    };
            // Add an Accept header for JSON format.
            Client.DefaultRequestHeaders.Accept.Clear();
            Client.DefaultRequestHeaders.Accept.Add( new MediaTypeWithQualityHeaderValue("application/json"));
        }

        public Uri Uri => Client.BaseAddress;

        HttpClient Client { get; }

        /// <summary>
        /// Explicit implementation: Dispose is reachable only through an IDisposable reference or a
        /// using statement.
        /// </summary>
        void IDisposable.Dispose() {
            Client.Dispose();
        }

        /// <summary>
        /// An AggregateException is replaced by its innermost inner exception, so callers see the
        /// root error rather than the wrapper.
        /// </summary>
        protected async Task<T> HttpGetJson<T>(string requestUri) {
            try {
                var response = await Client.GetAsync(requestUri);
                var json = await response.Content.ReadAsStringAsync();
                return JsonConvert.DeserializeObject<T>(json);
            } catch (AggregateException e) {
                throw GetInnermostException(e);
            }
        }

        public Task<Status> GetStatus() => HttpGetJson<Status>("/");
        public Task<Config> GetConfig() => HttpGetJson<Config>("/config");

        public Task<HostInfoWrapper> GetHostinfo() => HttpGetJson<HostInfoWrapper>("/hostinfo");

        /// <summary>
        /// Follows InnerException links to the last one; an exception with no inner exception is
        /// returned unchanged.
        /// </summary>
        Exception GetInnermostException(Exception exception) {
            while (exception.InnerException != null) {
                exception = exception.InnerException;
            }
            return exception;
        }
    }
}

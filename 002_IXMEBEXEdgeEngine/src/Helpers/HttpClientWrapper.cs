using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <summary>
    /// One HttpClient through the given proxy whose requests are all cancelled when the application exits.
    /// </summary>
    public class HttpClientWrapper : IDisposable
    {
        private readonly HttpClient _client;
        private readonly CancellationToken _globalCancellationToken;

        public HttpClientWrapper(CancellationToken globalCancellationToken, IWebProxy proxy)
        {
            _globalCancellationToken = globalCancellationToken;
            _client = new HttpClient(new HttpClientHandler { Proxy = proxy, UseProxy = proxy != null });
        }

        public void SetAuthorization(string apiKey)
        {
            _client.DefaultRequestHeaders.Authorization = string.IsNullOrWhiteSpace(apiKey) ? null : new AuthenticationHeaderValue("Bearer", apiKey);
        }

        private async Task<HttpResponseMessage> SendAsync(Uri url, TimeSpan? timeout, HttpCompletionOption completion = HttpCompletionOption.ResponseContentRead)
        {
            using (var cancellation = CancellationTokenSource.CreateLinkedTokenSource(_globalCancellationToken))
            {
                if (timeout.HasValue)
                    cancellation.CancelAfter(timeout.Value);
                var response = await _client.GetAsync(url, completion, cancellation.Token).ConfigureAwait(false);
                response.EnsureSuccessStatusCode();
                return response;
            }
        }

        public async Task<string> GetStringAsync(Uri url, TimeSpan? timeout = null)
        {
            using (var response = await SendAsync(url, timeout).ConfigureAwait(false))
                return await response.Content.ReadAsStringAsync().ConfigureAwait(false);
        }

        public async Task<T> GetAsync<T>(Uri url, TimeSpan? timeout = null)
            => JsonConvert.DeserializeObject<T>(await GetStringAsync(url, timeout).ConfigureAwait(false));

        /// <summary>Every value of the JSON answer, keyed by its JSON path.</summary>
        public async Task<IEnumerable<KeyValuePair<string, object>>> GetJsonPathDictionaryAsync(Uri url, TimeSpan? timeout = null)
        {
            var json = JToken.Parse(await GetStringAsync(url, timeout).ConfigureAwait(false));
            return json.SelectTokens("$..*").OfType<JValue>()
                .Select(value => new KeyValuePair<string, object>(value.Path, value.Value))
                .ToList();
        }

        public async Task DownloadFileAsync(Uri url, string filePath)
        {
            using (var response = await SendAsync(url, null, HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(false))
            using (var file = File.Create(filePath))
                await response.Content.CopyToAsync(file).ConfigureAwait(false);
        }

        void IDisposable.Dispose() => _client.Dispose();
    }
}

// Stand-in for Abot (1.x API), which NuGet does not serve: a real breadth-first crawler on HttpClient.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Abot.Core;
using Abot.Poco;
using Abot.Util;

namespace Abot.Crawler
{
    /// <summary>
    /// Crawls breadth-first from the root URI, one page at a time, waiting MinCrawlDelayPerDomainMilliSeconds between
    /// requests to the same host. The events are raised synchronously, in crawl order, before the crawl goes on.
    /// </summary>
    public class PoliteWebCrawler
    {
        private readonly AbotLogger _logger = new AbotLogger("AbotLogger");
        private readonly CrawlConfiguration _config;
        private readonly IHyperLinkParser _linkParser;
        private Func<PageToCrawl, CrawlContext, CrawlDecision> _shouldCrawlPage;
        private Func<CrawledPage, CrawlContext, CrawlDecision> _shouldCrawlPageLinks;
        private readonly Dictionary<string, DateTime> _lastRequestByHost = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);

        public event EventHandler<PageCrawlStartingArgs> PageCrawlStartingAsync;
        public event EventHandler<PageCrawlCompletedArgs> PageCrawlCompletedAsync;
        public event EventHandler<PageCrawlDisallowedArgs> PageCrawlDisallowedAsync;
        public event EventHandler<PageLinksCrawlDisallowedArgs> PageLinksCrawlDisallowedAsync;

        public PoliteWebCrawler(CrawlConfiguration crawlConfiguration, ICrawlDecisionMaker crawlDecisionMaker,
            IThreadManager threadManager, IScheduler scheduler, IPageRequester pageRequester,
            IHyperLinkParser hyperLinkParser, IMemoryManager memoryManager, IDomainRateLimiter domainRateLimiter,
            IRobotsDotTextFinder robotsDotTextFinder)
        {
            _config = crawlConfiguration;
            _linkParser = hyperLinkParser;
        }

        public void ShouldCrawlPage(Func<PageToCrawl, CrawlContext, CrawlDecision> decisionMaker) => _shouldCrawlPage = decisionMaker;
        public void ShouldCrawlPageLinks(Func<CrawledPage, CrawlContext, CrawlDecision> decisionMaker) => _shouldCrawlPageLinks = decisionMaker;

        public CrawlResult Crawl(Uri uri, CancellationTokenSource cancellationTokenSource) =>
            CrawlAsync(uri, cancellationTokenSource).GetAwaiter().GetResult();

        private async Task<CrawlResult> CrawlAsync(Uri uri, CancellationTokenSource cancellationTokenSource)
        {
            var context = new CrawlContext
            {
                RootUri = uri, CrawlConfiguration = _config,
                CancellationTokenSource = cancellationTokenSource
            };
            var result = new CrawlResult { RootUri = uri, CrawlContext = context };
            var watch = Stopwatch.StartNew();
            var token = context.CancellationTokenSource.Token;
            if (_config.HttpServicePointConnectionLimit > 0) ServicePointManager.DefaultConnectionLimit = _config.HttpServicePointConnectionLimit;

            var queue = new Queue<PageToCrawl>();
            var scheduled = new HashSet<string>();
            queue.Enqueue(new PageToCrawl(uri) { ParentUri = uri, IsInternal = true, IsRoot = true, CrawlDepth = 0 });
            scheduled.Add(uri.AbsoluteUri);
            _logger.Info($"About to crawl site [{uri.AbsoluteUri}]");

            try
            {
                using (var client = CreateClient())
                {
                    while (queue.Count > 0)
                    {
                        if (token.IsCancellationRequested) { context.IsCrawlHardStopRequested = true; token.ThrowIfCancellationRequested(); }
                        if (context.IsCrawlHardStopRequested || context.IsCrawlStopRequested) break;

                        var page = queue.Dequeue();
                        var decision = ShouldCrawl(page, context);
                        if (!decision.Allow)
                        {
                            PageCrawlDisallowedAsync?.Invoke(this, new PageCrawlDisallowedArgs(context, page, decision.Reason));
                            continue;
                        }

                        context.CrawledCount++;
                        context.CrawlCountByDomain.TryGetValue(page.Uri.Authority, out var domainCount);
                        context.CrawlCountByDomain[page.Uri.Authority] = domainCount + 1;
                        PageCrawlStartingAsync?.Invoke(this, new PageCrawlStartingArgs(context, page));

                        var crawledPage = await FetchAsync(client, page, token).ConfigureAwait(false);

                        // As Abot does: the page's links are parsed and scheduled before PageCrawlCompleted is raised,
                        // so a handler that changes the page's documents does not change the links crawled.
                        var linksDecision = ShouldCrawlLinks(crawledPage, context);
                        if (!linksDecision.Allow)
                        {
                            PageLinksCrawlDisallowedAsync?.Invoke(this, new PageLinksCrawlDisallowedArgs(context, crawledPage, linksDecision.Reason));
                            PageCrawlCompletedAsync?.Invoke(this, new PageCrawlCompletedArgs(context, crawledPage));
                            continue;
                        }

                        IEnumerable<Uri> links = _linkParser.GetLinks(crawledPage) ?? Enumerable.Empty<Uri>();
                        if (!_config.IsRespectUrlNamedAnchorOrHashbangEnabled)
                            links = links.Select(l => string.IsNullOrEmpty(l.Fragment) ? l : new Uri(l.GetLeftPart(UriPartial.Query)));
                        links = links.Distinct();
                        if (_config.MaxLinksPerPage > 0) links = links.Take(_config.MaxLinksPerPage);
                        foreach (var link in links)
                        {
                            if (!_config.IsUriRecrawlingEnabled && !scheduled.Add(link.AbsoluteUri)) continue;
                            queue.Enqueue(new PageToCrawl(link)
                            {
                                ParentUri = crawledPage.Uri,
                                CrawlDepth = crawledPage.CrawlDepth + 1,
                                IsInternal = IsInternalUri(link, context.RootUri)
                            });
                        }
                        PageCrawlCompletedAsync?.Invoke(this, new PageCrawlCompletedArgs(context, crawledPage));
                    }
                }
            }
            catch (Exception e)
            {
                result.ErrorException = e;
                _logger.Error($"An error occurred while crawling site [{uri}]: {e}");
            }

            watch.Stop();
            result.Elapsed = watch.Elapsed;
            _logger.Info($"Crawl complete for site [{uri}]: crawled [{context.CrawledCount}] pages in [{result.Elapsed}]");
            return result;
        }

        protected virtual bool IsInternalUri(Uri uri, Uri rootUri) =>
            string.Equals(uri.Authority, rootUri.Authority, StringComparison.OrdinalIgnoreCase);

        private CrawlDecision ShouldCrawl(PageToCrawl page, CrawlContext context)
        {
            string reason = null;
            if (page.Uri.Scheme != Uri.UriSchemeHttp && page.Uri.Scheme != Uri.UriSchemeHttps) reason = "Scheme does not begin with http";
            else if (_config.MaxPagesToCrawl > 0 && context.CrawledCount >= _config.MaxPagesToCrawl) reason = $"MaxPagesToCrawl limit of [{_config.MaxPagesToCrawl}] has been reached";
            else if (_config.MaxCrawlDepth >= 0 && page.CrawlDepth > _config.MaxCrawlDepth) reason = "Crawl depth is above max";
            else if (!page.IsInternal && !_config.IsExternalPageCrawlingEnabled) reason = "Link is external";
            else if (_config.MaxPagesToCrawlPerDomain > 0 && context.CrawlCountByDomain.TryGetValue(page.Uri.Authority, out var n)
                     && n >= _config.MaxPagesToCrawlPerDomain)
                reason = $"MaxPagesToCrawlPerDomain limit of [{_config.MaxPagesToCrawlPerDomain}] has been reached for domain [{page.Uri.Authority}]";
            if (reason != null) return new CrawlDecision { Allow = false, Reason = reason };
            return _shouldCrawlPage?.Invoke(page, context) ?? new CrawlDecision { Allow = true };
        }

        private CrawlDecision ShouldCrawlLinks(CrawledPage page, CrawlContext context)
        {
            string reason = null;
            if (string.IsNullOrWhiteSpace(page.Content?.Text)) reason = "Page has no content";
            else if (!page.IsInternal && !_config.IsExternalPageLinksCrawlingEnabled) reason = "Link is external";
            else if (_config.MaxCrawlDepth >= 0 && page.CrawlDepth >= _config.MaxCrawlDepth) reason = "Crawl depth is above max";
            if (reason != null) return new CrawlDecision { Allow = false, Reason = reason };
            return _shouldCrawlPageLinks?.Invoke(page, context) ?? new CrawlDecision { Allow = true };
        }

        private HttpClient CreateClient()
        {
            var handler = new HttpClientHandler
            {
                AllowAutoRedirect = _config.IsHttpRequestAutoRedirectsEnabled,
                UseCookies = _config.IsSendingCookiesEnabled,
                CookieContainer = new CookieContainer(),
                UseDefaultCredentials = _config.UseDefaultCredentials,
                AutomaticDecompression = _config.IsHttpRequestAutomaticDecompressionEnabled
                    ? DecompressionMethods.GZip | DecompressionMethods.Deflate : DecompressionMethods.None
            };
            if (_config.IsHttpRequestAutoRedirectsEnabled && _config.HttpRequestMaxAutoRedirects > 0)
                handler.MaxAutomaticRedirections = _config.HttpRequestMaxAutoRedirects;
            if (!_config.IsSslCertificateValidationEnabled)
                handler.ServerCertificateCustomValidationCallback = (m, c, ch, e) => true;
            var client = new HttpClient(handler)
            {
                Timeout = _config.HttpRequestTimeoutInSeconds > 0
                    ? TimeSpan.FromSeconds(_config.HttpRequestTimeoutInSeconds) : Timeout.InfiniteTimeSpan
            };
            if (!string.IsNullOrWhiteSpace(_config.UserAgentString))
                client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", _config.UserAgentString);
            client.DefaultRequestHeaders.TryAddWithoutValidation("Accept", "*/*");
            return client;
        }

        private async Task WaitForHostAsync(Uri uri, CancellationToken token)
        {
            if (_config.MinCrawlDelayPerDomainMilliSeconds <= 0) return;
            if (_lastRequestByHost.TryGetValue(uri.Authority, out var last))
            {
                var wait = last.AddMilliseconds(_config.MinCrawlDelayPerDomainMilliSeconds) - DateTime.UtcNow;
                if (wait > TimeSpan.Zero) await Task.Delay(wait, token).ConfigureAwait(false);
            }
            _lastRequestByHost[uri.Authority] = DateTime.UtcNow;
        }

        private async Task<CrawledPage> FetchAsync(HttpClient client, PageToCrawl page, CancellationToken token)
        {
            var crawledPage = new CrawledPage(page.Uri)
            {
                ParentUri = page.ParentUri, IsInternal = page.IsInternal, IsRoot = page.IsRoot, CrawlDepth = page.CrawlDepth
            };
            for (int attempt = 0; ; attempt++)
            {
                crawledPage.WebException = null;
                crawledPage.HttpWebResponse = null;
                crawledPage.Content = new PageContent();
                await WaitForHostAsync(page.Uri, token).ConfigureAwait(false);
                bool retryable = false;
                try
                {
                    using (var response = await client.GetAsync(page.Uri, HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(false))
                    {
                        var wrapper = Wrap(response, page.Uri);
                        crawledPage.HttpWebResponse = wrapper;
                        if (!response.IsSuccessStatusCode)
                        {
                            crawledPage.WebException = new WebException(
                                $"The remote server returned an error: ({(int)response.StatusCode}) {response.ReasonPhrase}.",
                                null, WebExceptionStatus.ProtocolError, null);
                            retryable = (int)response.StatusCode >= 500;
                        }
                        if (ShouldDownloadContent(wrapper))
                            crawledPage.Content = await ReadContentAsync(response).ConfigureAwait(false);
                    }
                }
                catch (OperationCanceledException) when (!token.IsCancellationRequested)
                {
                    crawledPage.WebException = new WebException($"The operation has timed out after {_config.HttpRequestTimeoutInSeconds} seconds.", WebExceptionStatus.Timeout);
                    retryable = true;
                }
                catch (HttpRequestException e)
                {
                    var inner = e.InnerException as WebException;
                    crawledPage.WebException = new WebException(e.Message + (e.InnerException != null ? " " + e.InnerException.Message : ""),
                        e, inner?.Status ?? WebExceptionStatus.UnknownError, null);
                    retryable = true;
                }
                if (!retryable || attempt >= _config.MaxRetryCount || token.IsCancellationRequested) break;
                _logger.Info($"Retrying [{page.Uri}] after: {crawledPage.WebException?.Message}");
                if (_config.MinRetryDelayInMilliseconds > 0) await Task.Delay(_config.MinRetryDelayInMilliseconds, token).ConfigureAwait(false);
            }
            return crawledPage;
        }

        private bool ShouldDownloadContent(HttpWebResponseWrapper response)
        {
            if (_config.MaxPageSizeInBytes > 0 && response.ContentLength > _config.MaxPageSizeInBytes) return false;
            if (string.IsNullOrWhiteSpace(_config.DownloadableContentTypes)) return true;
            var mediaType = (response.ContentType ?? "").Split(';')[0].Trim();
            if (mediaType.Length == 0) return false;
            return _config.DownloadableContentTypes.Split(',').Select(t => t.Trim())
                .Any(t => t.Length > 0 && string.Equals(t, mediaType, StringComparison.OrdinalIgnoreCase));
        }

        private async Task<PageContent> ReadContentAsync(HttpResponseMessage response)
        {
            var bytes = await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
            if (_config.MaxPageSizeInBytes > 0 && bytes.Length > _config.MaxPageSizeInBytes) return new PageContent();
            var charset = response.Content.Headers.ContentType?.CharSet?.Trim('"', ' ');
            Encoding encoding = Encoding.UTF8;
            if (!string.IsNullOrEmpty(charset)) { try { encoding = Encoding.GetEncoding(charset); } catch (ArgumentException) { } }
            return new PageContent { Bytes = bytes, Encoding = encoding, Text = encoding.GetString(bytes) };
        }

        private static HttpWebResponseWrapper Wrap(HttpResponseMessage response, Uri requested)
        {
            var w = new HttpWebResponseWrapper
            {
                StatusCode = response.StatusCode,
                ContentType = response.Content?.Headers.ContentType?.ToString() ?? "",
                ContentLength = response.Content?.Headers.ContentLength ?? -1,
                ResponseUri = response.RequestMessage?.RequestUri ?? requested
            };
            foreach (var h in response.Headers.Concat(response.Content?.Headers ?? Enumerable.Empty<KeyValuePair<string, IEnumerable<string>>>()))
                w.Headers.Add(h.Key, string.Join(", ", h.Value));
            return w;
        }
    }
}

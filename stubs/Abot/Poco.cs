// Stand-in for Abot (1.x API), which NuGet does not serve: the data classes of Abot.Poco that the project uses.
using System;
using System.Net;
using System.Text;
using System.Threading;
using AngleSharp.Html.Dom;
using AngleSharp.Html.Parser;

namespace Abot.Poco
{
    /// <summary>Crawl settings. 0 means "no limit" for the limits.</summary>
    public class CrawlConfiguration
    {
        public int MaxConcurrentThreads { get; set; } = 10;   // accepted; this stand-in crawls one page at a time
        public int MaxPagesToCrawl { get; set; } = 1000;
        public int MaxPagesToCrawlPerDomain { get; set; }
        public int MaxPageSizeInBytes { get; set; }
        public int MaxCrawlDepth { get; set; } = 100;
        public int MaxLinksPerPage { get; set; }
        public string UserAgentString { get; set; } = "Mozilla/5.0 (compatible; abot)";
        public string RobotsDotTextUserAgentString { get; set; } = "abot";   // accepted; robots.txt is not read
        public bool IsRespectRobotsDotTextEnabled { get; set; }                // accepted; robots.txt is not read
        public string DownloadableContentTypes { get; set; } = "text/html, text/plain";
        public bool IsUriRecrawlingEnabled { get; set; }
        public bool IsExternalPageCrawlingEnabled { get; set; }
        public bool IsExternalPageLinksCrawlingEnabled { get; set; }
        public int HttpServicePointConnectionLimit { get; set; } = 200;
        public int HttpRequestTimeoutInSeconds { get; set; } = 15;
        public int HttpRequestMaxAutoRedirects { get; set; } = 7;
        public bool IsHttpRequestAutoRedirectsEnabled { get; set; } = true;
        public bool IsHttpRequestAutomaticDecompressionEnabled { get; set; }
        public bool IsSendingCookiesEnabled { get; set; }
        public bool IsSslCertificateValidationEnabled { get; set; } = true;
        public bool IsRespectUrlNamedAnchorOrHashbangEnabled { get; set; }
        public int MinAvailableMemoryRequiredInMb { get; set; }   // accepted; memory is not watched
        public int MaxMemoryUsageInMb { get; set; }               // accepted; memory is not watched
        public int MaxMemoryUsageCacheTimeInSeconds { get; set; } // accepted; memory is not watched
        public bool IsForcedLinkParsingEnabled { get; set; }
        public int MaxRetryCount { get; set; }
        public int MinRetryDelayInMilliseconds { get; set; }
        public bool IsAlwaysLogin { get; set; }     // accepted; the stand-in does not log in
        public string LoginUser { get; set; }       // accepted; the stand-in does not log in
        public string LoginPassword { get; set; }   // accepted; the stand-in does not log in
        public bool UseDefaultCredentials { get; set; }
        public int MinCrawlDelayPerDomainMilliSeconds { get; set; }
    }

    public class CrawlDecision
    {
        public bool Allow { get; set; }
        public string Reason { get; set; } = "";
    }

    public class PageToCrawl
    {
        public PageToCrawl() { }
        public PageToCrawl(Uri uri) { Uri = uri; }
        public Uri Uri { get; set; }
        public Uri ParentUri { get; set; }
        public bool IsInternal { get; set; }
        public bool IsRoot { get; set; }
        public int CrawlDepth { get; set; }
        public override string ToString() => Uri?.AbsoluteUri;
    }

    public class PageContent
    {
        public byte[] Bytes { get; set; }
        public Encoding Encoding { get; set; }
        public string Text { get; set; } = "";
    }

    /// <summary>The parts of the HTTP response that callers read (no body; see <see cref="CrawledPage.Content"/>).</summary>
    public class HttpWebResponseWrapper
    {
        public HttpStatusCode StatusCode { get; set; }
        public string ContentType { get; set; } = "";
        public long ContentLength { get; set; } = -1;
        public Uri ResponseUri { get; set; }
        public WebHeaderCollection Headers { get; set; } = new WebHeaderCollection();
    }

    public class CrawledPage : PageToCrawl
    {
        private IHtmlDocument _angleSharp;
        private HtmlAgilityPack.HtmlDocument _hap;

        public CrawledPage(Uri uri) : base(uri) { }

        public HttpWebResponseWrapper HttpWebResponse { get; set; }
        public WebException WebException { get; set; }
        public PageContent Content { get; set; } = new PageContent();

        /// <summary>The content text parsed by AngleSharp, on first use.</summary>
        public IHtmlDocument AngleSharpHtmlDocument
        {
            get => _angleSharp ?? (_angleSharp = new HtmlParser().ParseDocument(Content?.Text ?? ""));
            set => _angleSharp = value;
        }

        /// <summary>The content text parsed by HtmlAgilityPack, on first use.</summary>
        public HtmlAgilityPack.HtmlDocument HtmlDocument
        {
            get
            {
                if (_hap == null) { _hap = new HtmlAgilityPack.HtmlDocument(); _hap.LoadHtml(Content?.Text ?? ""); }
                return _hap;
            }
            set => _hap = value;
        }
    }

    public class CrawlContext
    {
        public Uri RootUri { get; set; }
        public CrawlConfiguration CrawlConfiguration { get; set; }
        public CancellationTokenSource CancellationTokenSource { get; set; }
        public int CrawledCount { get; set; }
        public bool IsCrawlStopRequested { get; set; }
        public bool IsCrawlHardStopRequested { get; set; }
        public System.Collections.Generic.Dictionary<string, int> CrawlCountByDomain { get; } =
            new System.Collections.Generic.Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
    }

    public class CrawlResult
    {
        public Uri RootUri { get; set; }
        public TimeSpan Elapsed { get; set; }
        public Exception ErrorException { get; set; }
        public CrawlContext CrawlContext { get; set; }
    }

    public class CrawlArgs : EventArgs
    {
        public CrawlArgs(CrawlContext crawlContext) { CrawlContext = crawlContext; }
        public CrawlContext CrawlContext { get; }
    }

    public class PageCrawlStartingArgs : CrawlArgs
    {
        public PageCrawlStartingArgs(CrawlContext c, PageToCrawl p) : base(c) { PageToCrawl = p; }
        public PageToCrawl PageToCrawl { get; }
    }

    public class PageCrawlCompletedArgs : CrawlArgs
    {
        public PageCrawlCompletedArgs(CrawlContext c, CrawledPage p) : base(c) { CrawledPage = p; }
        public CrawledPage CrawledPage { get; }
    }

    public class PageCrawlDisallowedArgs : PageCrawlStartingArgs
    {
        public PageCrawlDisallowedArgs(CrawlContext c, PageToCrawl p, string reason) : base(c, p) { DisallowedReason = reason; }
        public string DisallowedReason { get; }
    }

    public class PageLinksCrawlDisallowedArgs : PageCrawlCompletedArgs
    {
        public PageLinksCrawlDisallowedArgs(CrawlContext c, CrawledPage p, string reason) : base(c, p) { DisallowedReason = reason; }
        public string DisallowedReason { get; }
    }
}

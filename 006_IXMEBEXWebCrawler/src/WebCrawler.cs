/*
 * Crawls one site from a starting address and stores the internal pages and resources it fetches
 * as entries in a zip archive, so the site can be browsed offline. The constructor sets up an Abot
 * PoliteWebCrawler with the custom LinkParser and with decisions that keep the crawl inside the
 * site, and it hooks PageCrawlCompleted to the completion event. Run performs the crawl and then
 * adds a readme entry that lists the stored files. PageCrawlCompleted names each entry through
 * GetEntryName. It rewrites links in HTML so they point at other entries and copies other content
 * byte for byte. zipLock serializes all access to the archive and to FileMap.
 */
using Abot.Crawler;
using Abot.Poco;
using Abot.Util;
using AngleSharp.Html;
using IXMEBEX.Edge.Common.Helpers;
using Newtonsoft.Json;
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.WebCrawler
{
    public class WebCrawler
    {
        private readonly ILogger Logger;
        private readonly PoliteWebCrawler Crawler;
        private readonly ZipArchive ZipArchive;
        private readonly Uri BeginUri;
        /// <summary>
        /// Guards both ZipArchive and FileMap; the completion handler and the readme writer in Run
        /// take it before creating any archive entry.
        /// </summary>
        private readonly object zipLock = new object();
        /// <summary>
        /// Entry names already claimed in the archive, in the order they were first seen; it serves
        /// as the duplicate check in PageCrawlCompleted and becomes the file list in the readme.
        /// </summary>
        private readonly List<string> FileMap;

        /// <summary>
        /// Only stores its arguments and prepares the crawler; nothing is fetched until Run. The
        /// logger may be null, since every log call goes through ?.
        /// </summary>
        public WebCrawler(Uri beginUri, ZipArchive zip, ILogger logger)
        {
            ZipArchive = zip;
            BeginUri = beginUri;
            Logger = logger;
            FileMap = new List<string>();

            // Limits are global: up to 5000 pages, no per-domain cap, no size or memory cap, and
            // at least one second between requests to the domain. DownloadableContentTypes names
            // the content types whose bodies Abot downloads: HTML, scripts, styles, images, JSON,
            // fonts and XML.
            CrawlConfiguration config = new CrawlConfiguration
            {
                MaxConcurrentThreads = 1,
                MaxPagesToCrawl = 5000,
                MaxPagesToCrawlPerDomain = 0, // Infinite, since we limit on a global level
                MaxPageSizeInBytes = 0, // Infinite
                UserAgentString = "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0) like Gecko",
                RobotsDotTextUserAgentString = "abot",
                DownloadableContentTypes = "text/plain, text/html "
                + ",text/javascript " //Javascript
                + ",text/css " //Css
                + ",image/jpeg ,image/png ,image/webp ,image/apng" // Image formats: jpg,png,webp,apng
                + ", application/json " //Json
                + ",application/ecmascript " // ecma
                + ",application/x-font-truetype" // fonts
                + ", application/xhtml+xml, application/xml", // markup
                IsUriRecrawlingEnabled = false,
                IsExternalPageCrawlingEnabled = false,
                IsExternalPageLinksCrawlingEnabled = false,
                HttpServicePointConnectionLimit = 200,
                HttpRequestTimeoutInSeconds = 15,
                HttpRequestMaxAutoRedirects = 7,
                IsHttpRequestAutoRedirectsEnabled = true,
                IsHttpRequestAutomaticDecompressionEnabled = true,
                IsSendingCookiesEnabled = true,
                IsSslCertificateValidationEnabled = true,
                IsRespectUrlNamedAnchorOrHashbangEnabled = false,
                MinAvailableMemoryRequiredInMb = 0, //Infinite
                MaxMemoryUsageInMb = 0, //Infinite
                MaxMemoryUsageCacheTimeInSeconds = 0, //Infinite
                MaxCrawlDepth = 100,
                MaxLinksPerPage = 1000,
                IsForcedLinkParsingEnabled = true,
                MaxRetryCount = 3,
                MinRetryDelayInMilliseconds = 0,
                IsAlwaysLogin = false,
                LoginUser = "",
                LoginPassword = "",
                UseDefaultCredentials = false,
                IsRespectRobotsDotTextEnabled = false,
                MinCrawlDelayPerDomainMilliSeconds = 1000
            };

            // The nulls leave Abot's default components in place; only the hyperlink parser is
            // replaced by LinkParser, so frame, iframe, link, script and img sources are queued as
            // well as the links the base parser finds.
            Crawler = new PoliteWebCrawler(config, null, null, null, null, new LinkParser(), null, null, null);

            // Pages outside the starting site are refused before they are requested, so only
            // internal pages are fetched.
            Crawler.ShouldCrawlPage((pageToCrawl, crawlContext) =>
            {
                if (!pageToCrawl.IsInternal)
                {
                    return new CrawlDecision { Allow = false, Reason = "Outside site" };
                }
                return new CrawlDecision { Allow = true };
            });
            // Even when a page is fetched, its links are only followed if the page itself is
            // internal.
            Crawler.ShouldCrawlPageLinks((crawledPage, crawlContext) =>
            {
                if (!crawledPage.IsInternal)
                    return new CrawlDecision { Allow = false, Reason = "We don't crawl links of external pages" };
                return new CrawlDecision { Allow = true };
            });

            Crawler.PageCrawlStartingAsync += (sender, e) =>
            {
                Logger?.Info($"About to crawl link {e.PageToCrawl.Uri.AbsoluteUri} which was found on page {e.PageToCrawl.ParentUri.AbsoluteUri}");
            };
            // PageCrawlCompleted is where each fetched page or resource is written to the archive.
            Crawler.PageCrawlCompletedAsync += PageCrawlCompleted;
            Crawler.PageCrawlDisallowedAsync += (sender, e) =>
            {
                Logger?.Trace($"Did not crawl page {e.PageToCrawl.Uri.AbsoluteUri} due to {e.DisallowedReason}");
            };
            Crawler.PageLinksCrawlDisallowedAsync += (sender, e) =>
            {
                Logger?.Trace($"Did not crawl the links on page {e.CrawledPage.Uri.AbsoluteUri} due to {e.DisallowedReason}");
            };
        }

        /// <summary>
        /// Runs the synchronous Crawl on a pool thread and awaits it, then writes a readme entry
        /// named after the host. Returns true once the readme is written; if the crawl or the write
        /// throws, it logs the exception and returns false.
        /// </summary>
        public async Task<bool> Run(CancellationTokenSource cancellationTokenSource)
        {
            try
            {
                var crawlStartTime = System.DateTimeOffset.UtcNow;
                var result = await Task.Run(() => Crawler.Crawl(BeginUri, cancellationTokenSource));
                // The lock keeps the readme from being created while a completion handler is still
                // adding an entry.
                lock (zipLock)
                using (var sw = new StreamWriter(ZipArchive.CreateEntry(BeginUri.Host + "-Readme.md").Open()))
                {
                    //header line for imports
                    sw.WriteLine("ecidca-webcrawl-v1");
                    sw.WriteLine("");

                    sw.WriteLine(string.Format("Webcrawl: {0}", BeginUri).H1());
                    sw.WriteLine("");
                    sw.WriteLine("Stats and info".H2());
                    sw.WriteLine($"{"Start:".Bold()} {crawlStartTime}".Bullet());
                    // Cancellation, a stop request or a hard stop request each add the TIMED OUT
                    // mark after the duration.
                    sw.WriteLine($"{"Duration:".Bold()} {result.Elapsed.TotalSeconds} seconds{(cancellationTokenSource.IsCancellationRequested || result.CrawlContext.IsCrawlStopRequested || result.CrawlContext.IsCrawlHardStopRequested ? " (TIMED OUT)".Bold() : string.Empty)}".Bullet());
                    sw.WriteLine($"{"Crawled page count:".Bold()} {result.CrawlContext.CrawledCount}".Bullet());
                    // A root path of / is shown as /index.html because SanitizeUri stores the site
                    // root under that name, so the readme names the entry that exists.
                    sw.WriteLine($"{"Root page:".Bold()} {((result.CrawlContext.RootUri.LocalPath == "/") ? "/index.html" : result.CrawlContext.RootUri.LocalPath)}".Bullet());
                    sw.WriteLine("");

                    sw.WriteLine(("Note".Bold() + " JavaScript rendered pages are not supported by the web crawler.").Italic());

                    sw.WriteLine("How to use:".H2());
                    sw.WriteLine("Open the root page(see above) using your favorite browser, use Firefox for best results. Under Windows right click on the root page and select \"Open With\"".Pre());

                    sw.WriteLine("File List:".H2());
                    // FileMap is read here under the same lock that guards its writes, giving one
                    // entry name per line.
                    sw.WriteLine(String.Join(Environment.NewLine, FileMap).Pre());
                }

                return true;
            }
            catch (Exception e)
            {
                Logger?.Error(e);
                return false;
            }
        }

        // This archive downloads all the content, all the CSS , JS and everything so can work offline on the user's machine
        private void PageCrawlCompleted(object sender, PageCrawlCompletedArgs e)
        {
            // Runs once per crawled page. Failures without a response and known binary types are
            // dropped. Everything else claims an entry name under the lock, and the entry is
            // written as an error report, as rewritten HTML or as a byte copy. The outer catch
            // means a failure on one page is only logged.
            try
            {
                var crawledPage = e.CrawledPage;
                var response = crawledPage.HttpWebResponse;
                Logger?.Debug($"Crawl of {response?.ResponseUri?.AbsoluteUri ?? crawledPage.Uri.AbsoluteUri} is being processed.");

                // No response together with a web exception means nothing arrived, so no entry is
                // created and the name stays unclaimed.
                if (response == null && crawledPage.WebException != null)
                {
                    Logger?.Info($"Failed to receive a response from {crawledPage.Uri.AbsoluteUri}, returned {crawledPage.WebException.Message}");
                    Logger?.Trace(JsonConvert.SerializeObject(crawledPage.WebException, Formatting.Indented));
                    return;
                }

                // Responses with these generic binary content types are not archived.
                if (response.ContentType == "application/octet-stream" || response.ContentType == "application/x-msdownload")
                {
                    Logger?.Info($"skipping download {response.ResponseUri.AbsoluteUri}, known binary file.");
                    return;
                }

                Logger?.Info($"starting to download {response.ResponseUri.AbsoluteUri}");

                try
                {
                    lock (zipLock)
                    {
                        // The name is computed and checked inside the lock, so two handlers cannot
                        // both claim it. Non-HTML names drop the query, so site.css?v=1 and
                        // site.css?v=2 map to the same entry and only the first one is stored.
                        var entryName = GetEntryName(response);
                        if (FileMap.Contains(entryName))
                        {
                            Logger?.Info($"skipping download {response.ResponseUri.AbsoluteUri}, it has already been downloaded.");
                            return;
                        }
                        else
                        {
                            FileMap.Add(entryName);
                        }

                        // Checked after the name is claimed; when a stop or cancellation is
                        // pending, no entry is created.
                        if (e.CrawlContext.CancellationTokenSource.IsCancellationRequested || e.CrawlContext.IsCrawlStopRequested || e.CrawlContext.IsCrawlHardStopRequested)
                        {
                            Logger?.Info($"skipping download {response.ResponseUri.AbsoluteUri}, cancellation requested.");
                            return;
                        }

                        // The entry is created before the status check, so a failed URL still gets
                        // a file at the path that links point to, holding the error report below.
                        using (var entryStream = ZipArchive.CreateEntry(entryName).Open())
                        {
                            // A non-OK status, or an exception alongside a response, produces an
                            // HTML report with the URL, the exception and the serialized response
                            // instead of the content.
                            if (crawledPage.WebException != null || response.StatusCode != HttpStatusCode.OK)
                            {
                                Logger?.Info($"Crawl of url failed {crawledPage.Uri.AbsoluteUri} with code {response?.StatusCode} because {crawledPage?.WebException?.Message ?? ""}");
                                using (var sw = new StreamWriter(entryStream))
                                {
                                    sw.WriteLine("<html>");
                                    sw.WriteLine("<head>");
                                    sw.WriteLine("<title>IXMEBEX WebCrawler error report page for: " + crawledPage.Uri.AbsoluteUri + "</title>");
                                    sw.WriteLine("</head>");
                                    sw.WriteLine("<body>");
                                    sw.WriteLine("<div id='error'>");
                                    sw.WriteLine("<h1>IXMEBEX WebCrawler Error report</h1>");
                                    sw.WriteLine("<span>The web crawl of the requested page failed. For more information regarding this failure see the information below or <a href='javascript:history.go(-1)'>return to the previous page</a>.</span>");
                                    sw.WriteLine("<h2>Requested Crawl URL</h2>");
                                    sw.WriteLine("<a href='" + crawledPage.Uri.AbsoluteUri + "'>" + crawledPage.Uri.AbsoluteUri + "</a>");
                                    sw.WriteLine("<h2>Exception</h2>");
                                    sw.WriteLine("<pre>");
                                    sw.WriteLine(crawledPage.WebException == null ? "No exception information available." : crawledPage.WebException.ToString());
                                    sw.WriteLine("</pre>");
                                    sw.WriteLine("<h2>Response Object</h2>");
                                    sw.WriteLine("<pre>");
                                    sw.WriteLine(response == null ? "No response object information" : Newtonsoft.Json.JsonConvert.SerializeObject(response, Formatting.Indented));
                                    sw.WriteLine("</pre>");
                                    sw.WriteLine("<h2>Exception Object</h2>");
                                    sw.WriteLine("<pre>");
                                    sw.WriteLine(crawledPage.WebException == null ? "No exception information available." : Newtonsoft.Json.JsonConvert.SerializeObject(crawledPage.WebException, Formatting.Indented));
                                    sw.WriteLine("</pre>");
                                    sw.WriteLine("</div>");
                                    sw.WriteLine("</body>");
                                    sw.WriteLine("</html>");
                                }
                                return;
                            }

                            Logger?.Info("Crawl of url succeeded {0}", response.ResponseUri.AbsoluteUri);

                            // AngleSharp can only be used to read, and parse html documents. If using AngleSharp, the html must first be parsed, at that time all localized links can be rewritten. Rewriting local links is required to be able to use the archive file standalone.
                            // For none-html files we'll always copy them 1:1 for now.
                            if (crawledPage.Content.Bytes != null && response.ContentType.Contains("html"))
                            {
                                //Parse the page to rewrite the links to become local
                                try
                                {
                                    // Rewrites the link attributes of the parsed AngleSharp
                                    // document in place, then serializes the modified document
                                    // into the entry; closing the writer also closes the entry
                                    // stream.
                                    WriteLocalizedLinkValues(crawledPage);
                                    var sw = new StreamWriter(entryStream);
                                    crawledPage.AngleSharpHtmlDocument.ToHtml(sw, new HtmlMarkupFormatter());
                                    sw.Close();
                                }
                                catch (Exception parseException)
                                {
                                    // If rewriting or serializing throws, the original bytes are
                                    // stored instead, with the links unchanged.
                                    Logger?.Warn($"Failed to parse page {crawledPage.Uri} using AngleSharp, defaulting to byte copy, this could result in broken links. {parseException}");
                                    entryStream.Write(crawledPage.Content.Bytes, 0, crawledPage.Content.Bytes.Length);
                                }
                            }
                            else
                            {
                                //This is a 1:1 copy, AngleSharp will only work on well structured documents, such as proper HTML docs, for CSS and such a 1:1 is a requirement
                                var data = DownloadResource(crawledPage.Uri);
                                // Non-HTML content is fetched again with a separate request rather
                                // than taken from the crawled page. An empty result, which
                                // DownloadResource also returns on failure, leaves the already
                                // created entry empty.
                                if (data.Length > 0)
                                {
                                    entryStream.Write(data, 0, data.Length);
                                }
                                else
                                {
                                    Logger?.Warn($"Could not download utl {crawledPage.Uri.AbsoluteUri}. Empty Content");
                                }
                            }
                        }
                    }
                }
                catch (WebException we)
                {
                    // A WebException while writing is logged with the status code, and processing
                    // still falls through to the finished message below.
                    Logger?.Warn($"Could not download url {crawledPage.Uri.AbsoluteUri}. Response status code {response.StatusCode}. {we}");
                }

                Logger?.Info("Finished downloading " + response.ResponseUri.AbsoluteUri);
            }
            catch (Exception ex)
            {
                // Catches everything else, including failures before the lock, so the error is
                // logged instead of escaping the event handler.
                Logger?.Error($"Failed to process crawled page {e.CrawledPage.Uri}: {ex}");
            }
        }

        /// <summary>
        /// Builds the archive path as the sanitized host followed by the sanitized URL path. HTML
        /// keeps its query, so each query variant becomes a separate page, while other types use
        /// the path alone. This has to match WriteLocalizedLinkValuesByTag, which strips queries
        /// only from link, script and img values. Example: an HTML path /docs/page?id=2 becomes
        /// /docs/page_id=2.html after the host.
        /// </summary>
        private string GetEntryName(HttpWebResponseWrapper response)
        {
            string host = response.ResponseUri.Host.SanitizeFilename();
            if (response.ContentType.Contains("text/html"))
            {
                return host + SanitizeUri(response.ResponseUri.PathAndQuery);
            }
            return host + SanitizeUri(response.ResponseUri.AbsolutePath);
        }

        /// <summary>
        /// Returns the full body, or on any exception logs it and returns an empty array, so
        /// callers test the length instead of catching.
        /// </summary>
        private byte[] DownloadResource(Uri resourceUri)
        {
            try
            {
                using (WebClient client = new WebClient())
                {
                    return client.DownloadData(resourceUri);
                }
            }
            catch (Exception e)
            {
                Logger?.Error($"Failed to download file {resourceUri.AbsoluteUri}. {e}");
                return new byte[] { };
            }
        }

        /// <summary>
        /// Anchors, frames and iframes lead to HTML entries whose names keep the query, so their
        /// queries stay. Link, script and img targets are stored by path alone, so their queries
        /// are removed.
        /// </summary>
        private void WriteLocalizedLinkValues(CrawledPage htmlPage)
        {
            WriteLocalizedLinkValuesByTag(htmlPage, "a", "href");
            WriteLocalizedLinkValuesByTag(htmlPage, "iframe", "src");
            WriteLocalizedLinkValuesByTag(htmlPage, "frame", "src");
            WriteLocalizedLinkValuesByTag(htmlPage, "link", "href", true);
            WriteLocalizedLinkValuesByTag(htmlPage, "script", "src", true);
            WriteLocalizedLinkValuesByTag(htmlPage, "img", "src", true);
        }

        /// <summary>
        /// Points each relative link in the document at the archive entry that GetEntryName would
        /// produce for it. Empty values, fragments, protocol-relative URLs and absolute URLs are
        /// left alone. Root-relative values get the relative root and the host folder prefixed.
        /// Values that already climb back to the site root get the host folder inserted after their
        /// first ../. All other values are only renamed by SanitizeUri.
        /// </summary>
        private void WriteLocalizedLinkValuesByTag(CrawledPage htmlPage, string tag, string attribute, bool removeQueryString = false)
        {
            var hrefLocations = htmlPage.AngleSharpHtmlDocument.QuerySelectorAll(tag);
            foreach (var tagHref in hrefLocations)
            {
                string tagHrefValue = tagHref.GetAttribute(attribute);
                // absolute, protocol-relative and same-page links stay as they are
                if (string.IsNullOrWhiteSpace(tagHrefValue) || tagHrefValue.StartsWith("#") || tagHrefValue.StartsWith("//") || Uri.IsWellFormedUriString(tagHrefValue, UriKind.Absolute))
                    continue;
                if (removeQueryString)
                {
                    // Keeps only the part before the first ?, so img.png?v=3 becomes img.png.
                    tagHrefValue = tagHrefValue.Split('?')[0];
                }

                string localizedUrl = SanitizeUri(tagHrefValue);
                int dirtyRefPos = localizedUrl.IndexOf("../");
                // Rewrite absolute root path links, and relative ones that climb to the site's root, to accepte a subfolder
                if (dirtyRefPos > -1 && localizedUrl.StartsWith(GetRelativeRoot(htmlPage.Uri)))
                {
                    // Example: on page /a/b/page the relative root is ../../../, so
                    // ../../../img/x.png becomes ../HOST/../../img/x.png, where HOST is the
                    // sanitized host. From the entry folder HOST/a/b, that resolves to
                    // HOST/img/x.png.
                    string patchedUrl = localizedUrl.Insert(dirtyRefPos + 3, htmlPage.Uri.Host.SanitizeFilename() + "/");
                    tagHref.SetAttribute(attribute, patchedUrl);
                }
                else if (localizedUrl[0] == '/')
                {
                    // Example: on page /a/b/page, /css/site.css becomes ../../../ followed by the
                    // sanitized host and /css/site.css. The path climbs from the entry folder to
                    // the archive root and then back into the host folder.
                    string patchedUrl = localizedUrl.Insert(0, GetRelativeRoot(htmlPage.Uri) + htmlPage.Uri.Host.SanitizeFilename());
                    tagHref.SetAttribute(attribute, patchedUrl);
                }
                else if (localizedUrl != tagHrefValue)
                {
                    // Plain relative values only need the renaming, such as page2 becoming
                    // page2.html; values that SanitizeUri leaves unchanged are not written back.
                    tagHref.SetAttribute(attribute, localizedUrl);
                }
            }
        }

        /// <summary>
        /// Returns one ../ per folder between a page's entry and the archive root. For /a/b/page
        /// the segments are /, a/, b/ and page, giving ../../../ for the folders HOST/a/b. For
        /// /a/b/ the entry is HOST/a/b.html, and three segments give ../../. For / there is one
        /// segment, so the result is ../.
        /// </summary>
        public static string GetRelativeRoot(Uri originalUrl)
        {
            int segmentCount = originalUrl.Segments.Length == 1 ? 1 : originalUrl.Segments.Length - 1;
            string relativePrefix = "";
            for (int i = 0; i != segmentCount; i++)
                relativePrefix += "../";
            return relativePrefix;
        }

        /// <summary>
        /// Maps a URL path to its file name in the archive. / becomes /index.html. A path without
        /// an extension loses trailing slashes and gains .html, so /docs/ becomes /docs.html. In
        /// every case ? is replaced by _, so /page?id=2 becomes /page_id=2.html.
        /// </summary>
        public static string SanitizeUri(string url)
        {
            if (url == "/")
                return "/index.html";

            if (!Path.HasExtension(url))
            {
                url = url.TrimEnd('/');
                return url.Replace("?", "_") + ".html";
            }
            else
            {
                return url.Replace("?", "_");
            }
        }
    }
}

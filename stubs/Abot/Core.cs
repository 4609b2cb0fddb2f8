// Stand-in for Abot (1.x API), which NuGet does not serve: the Abot.Core parts the project uses
// (the PoliteWebCrawler constructor's component interfaces and the HtmlAgilityPack link parser).
using System;
using System.Collections.Generic;
using System.Linq;
using Abot.Poco;
using Abot.Util;

namespace Abot.Core
{
    // Components PoliteWebCrawler accepts; the project passes null for all but the link parser,
    // and this stand-in does that work itself.
    public interface ICrawlDecisionMaker { }
    public interface IThreadManager { }
    public interface IScheduler { }
    public interface IPageRequester { }
    public interface IMemoryManager { }
    public interface IDomainRateLimiter { }
    public interface IRobotsDotTextFinder { }

    public interface IHyperLinkParser
    {
        /// <summary>Absolute http(s) links found on the page (fragments kept; the crawler strips them if configured).</summary>
        IEnumerable<Uri> GetLinks(CrawledPage crawledPage);
    }

    /// <summary>Finds the href values of a and area tags with HtmlAgilityPack and resolves them against the page.</summary>
    public class HapHyperLinkParser : IHyperLinkParser
    {
        protected AbotLogger _logger = new AbotLogger("AbotLogger");

        public virtual IEnumerable<Uri> GetLinks(CrawledPage crawledPage)
        {
            if (crawledPage == null) return Enumerable.Empty<Uri>();
            var pageUri = crawledPage.HttpWebResponse?.ResponseUri ?? crawledPage.Uri;
            var baseUri = pageUri;
            var baseHref = GetBaseHrefValue(crawledPage);
            if (!string.IsNullOrWhiteSpace(baseHref) && Uri.TryCreate(pageUri, baseHref.Trim(), out var b)) baseUri = b;

            var links = new List<Uri>();
            foreach (var href in GetHrefValues(crawledPage) ?? Enumerable.Empty<string>())
            {
                if (string.IsNullOrWhiteSpace(href)) continue;
                var value = System.Net.WebUtility.HtmlDecode(href.Trim());
                if (!Uri.TryCreate(baseUri, value, out var uri)) { _logger.Debug($"Could not parse link [{value}] on page [{pageUri}]"); continue; }
                if (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps) continue;
                if (!links.Contains(uri)) links.Add(uri);
            }
            return links;
        }

        protected virtual IEnumerable<string> GetHrefValues(CrawledPage crawledPage)
        {
            var nodes = crawledPage.HtmlDocument.DocumentNode.SelectNodes("//a[@href] | //area[@href]");
            if (nodes == null) return new List<string>();
            return nodes.Select(n => n.GetAttributeValue("href", "")).ToList();
        }

        protected virtual string GetBaseHrefValue(CrawledPage crawledPage)
        {
            var node = crawledPage.HtmlDocument.DocumentNode.SelectSingleNode("//base[@href]");
            return node?.GetAttributeValue("href", "") ?? "";
        }
    }
}

namespace Abot.Util
{
    /// <summary>Minimal logger (Abot used log4net); writes to System.Diagnostics.Trace.</summary>
    public class AbotLogger
    {
        private readonly string _name;
        public AbotLogger(string name) { _name = name; }
        private void Write(string level, object message) => System.Diagnostics.Trace.WriteLine($"{DateTime.Now:O} {level} {_name} {message}");
        public void Debug(object message) => Write("DEBUG", message);
        public void Info(object message) => Write("INFO", message);
        public void Warn(object message) => Write("WARN", message);
        public void Error(object message) => Write("ERROR", message);
    }
}

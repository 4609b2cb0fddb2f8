using System;
using System.Collections.Generic;
using System.Linq;
using Abot.Core;
using Abot.Poco;

namespace IXMEBEX.WebCrawler
{
    /// <summary>
    /// The Abot Rule design does not support crawling resources other than html. This class will enable the crawling of other resources,
    /// but just the href values and only of the specific tags.
    /// </summary>
    public class LinkParser : HapHyperLinkParser
    {
        /// <summary>
        /// Returns html link values from <see cref="CrawledPage"/> dom element
        /// </summary>
        /// <param name="crawledPage">crawled page</param>
        protected override IEnumerable<string> GetHrefValues(CrawledPage crawledPage)
        {
            var resources = base.GetHrefValues(crawledPage).ToList();
            try
            {
                resources = resources
                    .Concat(GetLinkValuesFromTag(crawledPage, "frame", "src"))
                    .Concat(GetLinkValuesFromTag(crawledPage, "iframe", "src"))
                    .Concat(GetLinkValuesFromTag(crawledPage, "link", "href"))
                    .Concat(GetLinkValuesFromTag(crawledPage, "script", "src"))
                    .Concat(GetLinkValuesFromTag(crawledPage, "img", "src"))
                    .ToList();
            }catch (Exception e)
            {
                _logger.Info(e);
            }

            return resources;
        }

        private IEnumerable<string> GetLinkValuesFromTag(CrawledPage crawledPage, string tag, string attribute)
        {
            var urls = new List<string>();
            var hrefLocations = crawledPage.AngleSharpHtmlDocument.QuerySelectorAll(tag);
            if (hrefLocations != null)
            {
                urls.AddRange(hrefLocations.Select(x => x.Attributes[attribute]?.Value));
            }
            return urls;
        }
    }
}

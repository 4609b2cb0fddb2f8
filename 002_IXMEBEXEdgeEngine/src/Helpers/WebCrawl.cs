/*
 * Runs a web crawl of one HTTP address into a ZIP archive, recording when the scan started and how
 * long it took.
 */
using System;
using System.Diagnostics;
using System.IO.Compression;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.WebCrawler;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class WebCrawl
    {
        public WebCrawl(Uri url)
        {
            Url = url;
        }

        /// <summary>
        /// The URI is built from the device's endpoint address with the plain http scheme and its
        /// default port, so the endpoint's own port is not used.
        /// </summary>
        public WebCrawl(NetworkDevice device)
            : this(new UriBuilder(Uri.UriSchemeHttp, device.Endpoint.Address.ToString()).Uri)
        {
        }

        public TimeSpan Duration { get; private set; }

        public DateTimeOffset ScanStartTime { get; private set; }

        public Uri Url { get; }

        /// <summary>
        /// ScanStartTime is set before crawling. Duration is updated only when the crawler's Run
        /// completes without throwing, so after a failed run it keeps its previous value.
        /// </summary>
        public async Task RunAsync(ZipArchive archive, CancellationTokenSource cancellationTokenSource, ILogger logger = null)
        {
            var stopwatch = new Stopwatch();
            ScanStartTime = DateTimeOffset.UtcNow;
            stopwatch.Start();
            logger?.Debug($"Starting Webscan of: {Url}");

            await new IXMEBEX.WebCrawler.WebCrawler(Url, archive, logger).Run(cancellationTokenSource);

            stopwatch.Stop();
            Duration = stopwatch.Elapsed;
            logger?.Debug($"{Url}: End of Webscan Total time {stopwatch.ElapsedMilliseconds}ms");
        }
    }
}

/*
 * Fetches a page from a network device and returns the text of one element in it, which lets a web
 * instruction be run against the device.
 */
namespace IXMEBEX.Edge.Engine.Scanning
{
	using AngleSharp.Html.Parser;
	using IXMEBEX.Edge.Common.Models;
	using IXMEBEX.Edge.Common.Scanning;
	using IXMEBEX.Edge.Engine.Helpers;
	using IXMEBEX.Edge.Engine.Models;
	using System;
	using System.Collections.Generic;
	using System.Threading;
	using System.Threading.Tasks;

	public class WebScan : IScanRunner
	{
		public WebScan(Uri uri, string domSelector, System.Net.IWebProxy proxy)
		{
			Uri = uri;
			DomSelector = domSelector;
			Proxy = proxy;
		}

		public Uri Uri { get; }
		public string DomSelector { get; }
		public System.Net.IWebProxy Proxy { get; }

		/// <summary>The text of the first element that <see cref="DomSelector"/> selects in the device's page at <see cref="Uri"/>, under the scan instruction's id.</summary>
		public async Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken)
		{
			var url = new Uri(new Uri("http://" + ((NetworkDevice)device).Endpoint.Address), Uri);
			string html;
			using (var client = new HttpClientWrapper(cancellationToken, Proxy))
				html = await client.GetStringAsync(url).ConfigureAwait(false);

			// Throwing here means a selector that matches nothing fails the scan instead of
			// returning empty data.
			var selected = new HtmlParser().ParseDocument(html).QuerySelector(DomSelector)
				?? throw new KeyNotFoundException($"{DomSelector} matches nothing in {url}");

			// The id rebuilds the web;escaped-url;selector form that WebScanFactory parses.
			return new[] { new ScannedData { Data = selected.TextContent, DataType = "string", Id = $"web;{Uri.EscapeDataString(Uri.OriginalString)};{DomSelector}" } };
		}
	}
}

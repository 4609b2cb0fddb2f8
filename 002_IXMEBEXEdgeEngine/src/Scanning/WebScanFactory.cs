/*
 * Turns instructions of the form web;percent-encoded relative URL;CSS selector into WebScan
 * runners that share this factory's proxy.
 */
namespace IXMEBEX.Edge.Engine.Scanning
{
	using System;
	using System.Text.RegularExpressions;
	using IXMEBEX.Edge.Common.Scanning;

	public class WebScanFactory : IScanRunnerFactory
	{
		protected readonly System.Net.IWebProxy Proxy;

		public WebScanFactory(System.Net.IWebProxy proxy)
		{
			Proxy = proxy;
		}

		/// <summary>
		/// The url group takes only unreserved characters and %XX escapes, and the selector group
		/// takes the rest of the line.
		/// </summary>
		static Regex ParseRegex = new Regex(@"web;(?<url>(?:[A-Z0-9~\-\._!~\*'()]|%[0-9A-F]{2})+);(?<domselector>.*)", RegexOptions.IgnoreCase);


		public IScanRunner TryParse(string scanInstruction)
		{
			var match = ParseRegex.Match(scanInstruction);

			if (!match.Success)
				return null; // Let the next factory create us.

			// For example, "web;status%2Fpage;h1" becomes Uri "status/page" with selector "h1".
			// Text that unescapes to an invalid relative URI throws UriFormatException.
			return new WebScan(
				new Uri(
					Uri.UnescapeDataString(match.Groups["url"].Value),
					UriKind.Relative),
				match.Groups["domselector"].Value,
				Proxy);
		}
	}
}

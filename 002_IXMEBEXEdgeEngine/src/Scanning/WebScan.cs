namespace IXMEBEX.Edge.Engine.Scanning
{
	using IXMEBEX.Edge.Common.Models;
	using IXMEBEX.Edge.Common.Scanning;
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

		public Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken)
		{
			throw new NotImplementedException();
		}
	}
}

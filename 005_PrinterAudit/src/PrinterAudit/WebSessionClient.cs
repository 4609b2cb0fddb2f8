/*
 * Sends one HTTP request per call, as a form POST when post text is given, and returns the
 * response body as text. Cookies carry across calls on the same instance.
 */
using System.IO;
using System.Net;

namespace PrinterAudit
{
	internal sealed class WebSessionClient
	{
		private string cookie;

		private readonly CookieContainer myCookieContainer = new CookieContainer();

		public WebSessionClient()
		{
		}

		public string SendRequest(string url,
								  int timeout,
								  string post)
		{
			/* Create an HTTP request and a cookie container */
			HttpWebRequest myRequest = (HttpWebRequest)WebRequest.Create(url);

			// Until a redirect has supplied a raw cookie header, cookies travel through the shared
			// container. After that, the stored header is sent instead.
			if (cookie == null)
			{
				myRequest.CookieContainer = myCookieContainer;
			}
			else
			{
				myRequest.Headers["Cookie"] = cookie;
			}

			myRequest.Timeout = timeout;

			if (post != null)
			{
				myRequest.Method = "POST";
				myRequest.ContentType = "application/x-www-form-urlencoded";
				myRequest.ContentLength = post.Length;
				using (StreamWriter writer = new StreamWriter(myRequest.GetRequestStream()))
				{
					writer.Write(post);
				}
			}

			using (HttpWebResponse httpWebResponse = (HttpWebResponse)myRequest.GetResponse())
			{
				myCookieContainer.Add(httpWebResponse.Cookies);
				// A redirect status returns null and stores its Set-Cookie header for later calls.
				if (httpWebResponse.StatusCode == HttpStatusCode.Redirect)
				{
					cookie = httpWebResponse.GetResponseHeader("Set-Cookie");
					return null;
				}
				using (StreamReader reader = new StreamReader(httpWebResponse.GetResponseStream()))
				{
					return reader.ReadToEnd();
				}
			}
		}
	}


}

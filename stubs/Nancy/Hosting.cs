// Stand-in for Nancy.Hosting.Self 1.x: NancyHost serving a bootstrapper over System.Net.HttpListener.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Nancy.Bootstrapper;

namespace Nancy.Hosting.Self
{
    public class AutomaticUrlReservationCreationFailureException : Exception
    {
        public AutomaticUrlReservationCreationFailureException(IEnumerable<string> prefixes, Exception inner)
            : base("Unable to listen on " + string.Join(", ", prefixes) + ": " + inner?.Message, inner) { }
    }

    public class HostConfiguration
    {
        /// <summary>A base URI that names localhost listens on every address ("+"); false keeps it to loopback.</summary>
        public bool RewriteLocalhost { get; set; } = true;
        public Action<Exception> UnhandledExceptionCallback { get; set; } = ex => { };
    }

    public class NancyHost : IDisposable
    {
        private readonly INancyBootstrapper _bootstrapper;
        private readonly HostConfiguration _configuration;
        private readonly IList<Uri> _baseUris;
        private HttpListener _listener;
        private volatile bool _running;

        public NancyHost(INancyBootstrapper bootstrapper, HostConfiguration configuration, params Uri[] baseUris)
        {
            _bootstrapper = bootstrapper;
            _configuration = configuration;
            _baseUris = baseUris;
            _bootstrapper.Initialise();
        }

        // localhost becomes "+" (every address) with RewriteLocalhost, else localhost and 127.0.0.1.
        private IEnumerable<string> Prefixes => _baseUris.SelectMany(uri =>
        {
            var hosts = !uri.Host.Equals("localhost", StringComparison.OrdinalIgnoreCase) ? new[] { uri.Host }
                : _configuration.RewriteLocalhost ? new[] { "+" } : new[] { "localhost", "127.0.0.1" };
            var path = uri.AbsolutePath.EndsWith("/") ? uri.AbsolutePath : uri.AbsolutePath + "/";
            return hosts.Select(host => $"{uri.Scheme}://{host}:{uri.Port}{path}");
        }).ToList();

        public void Start()
        {
            var prefixes = Prefixes.ToList();
            var listener = new HttpListener();
            foreach (var prefix in prefixes) listener.Prefixes.Add(prefix);
            try
            {
                listener.Start();
            }
            catch (Exception ex) when (ex is HttpListenerException || ex is System.Net.Sockets.SocketException)
            {
                try { listener.Close(); } catch { }
                if (_configuration.RewriteLocalhost) throw new AutomaticUrlReservationCreationFailureException(prefixes, ex);
                throw;
            }
            _listener = listener;
            _running = true;
            var thread = new Thread(() => Listen(listener)) { IsBackground = true, Name = "NancyHost" };
            thread.Start();
        }

        private void Listen(HttpListener listener)
        {
            while (_running)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception ex)
                {
                    if (_running) _configuration.UnhandledExceptionCallback?.Invoke(ex);
                    else return;
                    if (!listener.IsListening) return;
                    continue;
                }
                Task.Run(() => Process(ctx));
            }
        }

        private void Process(HttpListenerContext ctx)
        {
            try
            {
                var request = ToNancyRequest(ctx.Request);
                var context = new NancyContext { Request = request };
                var response = _bootstrapper.HandleRequest(context) ?? new Response { StatusCode = HttpStatusCode.InternalServerError };

                var output = ctx.Response;
                output.StatusCode = (int)response.StatusCode;
                if (response.ContentType != null) output.ContentType = response.ContentType;
                foreach (var header in response.Headers)
                {
                    if (header.Key.Equals("Content-Type", StringComparison.OrdinalIgnoreCase)) output.ContentType = header.Value;
                    else if (header.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase)) continue;
                    else output.Headers[header.Key] = header.Value;
                }

                if (request.Method == "HEAD" || response.Contents == null)
                {
                    output.Close();
                    return;
                }

                output.SendChunked = true;
                using (var body = output.OutputStream)
                    response.Contents(body);
                output.Close();
            }
            catch (Exception ex)
            {
                _configuration.UnhandledExceptionCallback?.Invoke(ex);
                try { ctx.Response.Abort(); } catch { }
            }
        }

        private static Request ToNancyRequest(HttpListenerRequest r)
        {
            var headers = new Dictionary<string, IEnumerable<string>>(StringComparer.OrdinalIgnoreCase);
            foreach (string key in r.Headers.AllKeys)
                headers[key] = r.Headers.GetValues(key) ?? new string[0];

            var url = new Url
            {
                Scheme = r.Url.Scheme,
                HostName = r.Url.Host,
                Port = r.Url.Port,
                // the raw path: an escaped '/' stays inside its segment and is unescaped as a route parameter
                Path = string.IsNullOrEmpty(r.RawUrl) || !r.RawUrl.StartsWith("/") ? r.Url.AbsolutePath : r.RawUrl.Split('?')[0],
                Query = r.Url.Query,
            };
            return new Request(r.HttpMethod.ToUpperInvariant(), url, headers);
        }

        public void Stop()
        {
            _running = false;
            try { _listener?.Stop(); _listener?.Close(); } catch (ObjectDisposedException) { }
            _listener = null;
        }

        public void Dispose()
        {
            Stop();
            _bootstrapper.Dispose();
        }
    }
}

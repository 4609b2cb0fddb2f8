// Stand-in for Nancy 1.x: the core request/response model (NancyContext, Request, Response,
// HttpStatusCode, DynamicDictionary), NancyModule with its Get route indexer, and ISerializer.
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.IO;
using System.Linq;
using System.Text;
using Nancy.Responses.Negotiation;

namespace Nancy
{
    public enum HttpStatusCode
    {
        Continue = 100, SwitchingProtocols = 101,
        OK = 200, Created = 201, Accepted = 202, NonAuthoritativeInformation = 203, NoContent = 204, ResetContent = 205, PartialContent = 206,
        MultipleChoices = 300, MovedPermanently = 301, Found = 302, SeeOther = 303, NotModified = 304, UseProxy = 305, TemporaryRedirect = 307,
        BadRequest = 400, Unauthorized = 401, PaymentRequired = 402, Forbidden = 403, NotFound = 404, MethodNotAllowed = 405, NotAcceptable = 406,
        ProxyAuthenticationRequired = 407, RequestTimeout = 408, Conflict = 409, Gone = 410, LengthRequired = 411, PreconditionFailed = 412,
        RequestEntityTooLarge = 413, RequestUriTooLong = 414, UnsupportedMediaType = 415, RequestedRangeNotSatisfiable = 416, ExpectationFailed = 417,
        UnprocessableEntity = 422, TooManyRequests = 429,
        InternalServerError = 500, NotImplemented = 501, BadGateway = 502, ServiceUnavailable = 503, GatewayTimeout = 504, HttpVersionNotSupported = 505,
    }

    /// <summary>Name/value bag readable as <c>dict["name"]</c> or <c>dict.name</c>; values are strings (null when absent).</summary>
    public class DynamicDictionary : DynamicObject
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public dynamic this[string name]
        {
            get => _values.TryGetValue(name, out var v) ? v : null;
            set => _values[name] = value;
        }

        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            _values.TryGetValue(binder.Name, out result);
            return true;
        }

        public static DynamicDictionary FromQueryString(string query)
        {
            var dict = new DynamicDictionary();
            foreach (var part in (query ?? "").TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = part.IndexOf('=');
                string key = Uri.UnescapeDataString((eq < 0 ? part : part.Substring(0, eq)).Replace('+', ' '));
                string value = eq < 0 ? "" : Uri.UnescapeDataString(part.Substring(eq + 1).Replace('+', ' '));
                dict._values[key] = dict._values.TryGetValue(key, out var old) ? old + "," + value : value;
            }
            return dict;
        }
    }

    public class Url
    {
        public string Scheme { get; set; } = "http";
        public string HostName { get; set; } = "";
        public int? Port { get; set; }
        public string Path { get; set; } = "/";
        public string Query { get; set; } = "";

        public override string ToString()
            => $"{Scheme}://{HostName}{(Port.HasValue ? ":" + Port : "")}{Path}{Query}";
    }

    public class Request
    {
        public Request(string method, Url url, IDictionary<string, IEnumerable<string>> headers)
        {
            Method = method;
            Url = url;
            Headers = headers;
            Query = DynamicDictionary.FromQueryString(url.Query);
        }

        public string Method { get; }
        public Url Url { get; }
        public dynamic Query { get; }
        public IDictionary<string, IEnumerable<string>> Headers { get; }

        /// <summary>Accept header as (media range, quality) pairs, best first.</summary>
        public IEnumerable<Tuple<string, decimal>> Accept
        {
            get
            {
                if (!Headers.TryGetValue("Accept", out var values)) return new[] { Tuple.Create("*/*", 1m) };
                return values.SelectMany(v => v.Split(','))
                    .Select((part, index) =>
                    {
                        var pieces = part.Split(';');
                        decimal q = 1m;
                        foreach (var p in pieces.Skip(1))
                        {
                            var kv = p.Split('=');
                            if (kv.Length == 2 && kv[0].Trim() == "q")
                                decimal.TryParse(kv[1].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out q);
                        }
                        return new { range = pieces[0].Trim().ToLowerInvariant(), q, index };
                    })
                    .Where(x => x.range.Length > 0)
                    .OrderByDescending(x => x.q).ThenBy(x => x.index)
                    .Select(x => Tuple.Create(x.range, x.q)).ToList();
            }
        }
    }

    public class Response : IDisposable
    {
        public static readonly Action<Stream> NoBody = s => { };

        public Response()
        {
            StatusCode = HttpStatusCode.OK;
            ContentType = "text/html";
            Contents = NoBody;
            Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        }

        public HttpStatusCode StatusCode { get; set; }
        public string ContentType { get; set; }
        public Action<Stream> Contents { get; set; }
        public IDictionary<string, string> Headers { get; set; }

        public static implicit operator Response(HttpStatusCode statusCode) => new Response { StatusCode = statusCode };

        public virtual void Dispose() { }
    }

    public class TextResponse : Response
    {
        public TextResponse(string contents, string contentType = "text/plain", Encoding encoding = null)
        {
            encoding = encoding ?? new UTF8Encoding(false);
            ContentType = contentType.Contains("charset") ? contentType : contentType + "; charset=" + encoding.WebName;
            var bytes = encoding.GetBytes(contents ?? "");
            Contents = s => s.Write(bytes, 0, bytes.Length);
        }
    }

    public class NancyContext : IDisposable
    {
        public Request Request { get; set; }
        public Response Response { get; set; }
        public NegotiationContext NegotiationContext { get; set; } = new NegotiationContext();
        public void Dispose() { }
    }

    public interface ISerializer
    {
        bool CanSerialize(string contentType);
        void Serialize<TModel>(string contentType, TModel model, Stream outputStream);
    }

    public sealed class Route
    {
        public Route(string method, string path, Func<dynamic, dynamic> action)
        {
            Method = method;
            Path = path;
            Action = action;
            Segments = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
        }

        public string Method { get; }
        public string Path { get; }
        public Func<dynamic, dynamic> Action { get; }
        internal string[] Segments { get; }

        /// <summary>Matches the request path; returns the captured {name} segments, or null.</summary>
        internal DynamicDictionary Match(string[] requestSegments, out int literalCount)
        {
            literalCount = 0;
            if (requestSegments.Length != Segments.Length) return null;
            var parameters = new DynamicDictionary();
            for (int i = 0; i < Segments.Length; i++)
            {
                var seg = Segments[i];
                if (seg.StartsWith("{") && seg.EndsWith("}"))
                {
                    var name = seg.Substring(1, seg.Length - 2);
                    int colon = name.IndexOf(':');
                    if (colon >= 0) name = name.Substring(0, colon);
                    parameters[name] = Uri.UnescapeDataString(requestSegments[i]);
                }
                else if (string.Equals(seg, Uri.UnescapeDataString(requestSegments[i]), StringComparison.OrdinalIgnoreCase))
                    literalCount++;
                else
                    return null;
            }
            return parameters;
        }
    }

    public abstract class NancyModule
    {
        private readonly List<Route> _routes = new List<Route>();

        public IEnumerable<Route> Routes => _routes;
        public NancyContext Context { get; set; }
        public Request Request => Context?.Request;

        public RouteBuilder Get => new RouteBuilder("GET", this);

        /// <summary>A negotiator for the current request.</summary>
        public Negotiator Negotiate => new Negotiator(Context);

        public class RouteBuilder
        {
            private readonly string _method;
            private readonly NancyModule _module;

            public RouteBuilder(string method, NancyModule module)
            {
                _method = method;
                _module = module;
            }

            public Func<dynamic, dynamic> this[string path]
            {
                set => _module._routes.Add(new Route(_method, path, value));
            }
        }
    }
}

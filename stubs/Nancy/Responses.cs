// Stand-in for Nancy 1.x: file responses, Nancy.Serialization.JsonNet's serializer (on Newtonsoft.Json)
// and content negotiation.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Nancy.Conventions;
using Nancy.ViewEngines;
using Newtonsoft.Json;

namespace Nancy.Responses
{
    public static class MimeTypes
    {
        private static readonly Dictionary<string, string> Map = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            [".html"] = "text/html", [".htm"] = "text/html", [".css"] = "text/css", [".js"] = "application/javascript",
            [".json"] = "application/json", [".txt"] = "text/plain", [".log"] = "text/plain", [".xml"] = "application/xml",
            [".png"] = "image/png", [".jpg"] = "image/jpeg", [".jpeg"] = "image/jpeg", [".gif"] = "image/gif",
            [".svg"] = "image/svg+xml", [".ico"] = "image/vnd.microsoft.icon", [".woff"] = "font/woff", [".woff2"] = "font/woff2",
            [".ttf"] = "font/ttf", [".eot"] = "application/vnd.ms-fontobject", [".map"] = "application/json",
        };

        public static string GetMimeType(string fileName)
            => Map.TryGetValue(Path.GetExtension(fileName ?? "") ?? "", out var type) ? type : "application/octet-stream";
    }

    /// <summary>Sends a file from disk that lies under one of <see cref="SafePaths"/>.</summary>
    public class GenericFileResponse : Response
    {
        public static IList<string> SafePaths { get; set; } = new List<string>();

        public GenericFileResponse(string filePath, string contentType, NancyContext context)
        {
            ContentType = contentType;
            var fullPath = Path.GetFullPath(filePath);
            if (!SafePaths.Any(root => fullPath.StartsWith(Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.Ordinal))
                || !File.Exists(fullPath))
            {
                StatusCode = HttpStatusCode.NotFound;
                return;
            }

            Contents = stream =>
            {
                // other writers (e.g. a logger) may hold the file open
                using (var file = new FileStream(fullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                    file.CopyTo(stream);
            };
        }
    }

    /// <summary>Sends the manifest resource "{resourcePath}.{name}" of an assembly.</summary>
    public class EmbeddedFileResponse : Response
    {
        public EmbeddedFileResponse(Assembly assembly, string resourcePath, string name)
        {
            ContentType = MimeTypes.GetMimeType(name);
            var wanted = resourcePath + "." + name;
            var resource = assembly.GetManifestResourceNames().FirstOrDefault(n => n.Equals(wanted, StringComparison.OrdinalIgnoreCase));
            if (resource == null || string.IsNullOrEmpty(name))
            {
                StatusCode = HttpStatusCode.NotFound;
                return;
            }
            byte[] bytes;
            using (var s = assembly.GetManifestResourceStream(resource))
            using (var ms = new MemoryStream())
            {
                s.CopyTo(ms);
                bytes = ms.ToArray();
            }
            Headers["ETag"] = "\"" + bytes.Length.ToString("x") + BitConverter.ToString(System.Security.Cryptography.MD5.Create().ComputeHash(bytes), 0, 4).Replace("-", "") + "\"";
            Contents = stream => stream.Write(bytes, 0, bytes.Length);
        }
    }

    public class JsonResponse : Response
    {
        public JsonResponse(object model, ISerializer serializer, string contentType = "application/json")
        {
            ContentType = contentType + "; charset=utf-8";
            Contents = stream => serializer.Serialize(contentType, model, stream);
        }
    }

    /// <summary>Nancy's default JSON serializer, named only where the engine removes it from the defaults; the stand-in's defaults leave it out.</summary>
    public class DefaultJsonSerializer { }

    internal static class JsonContent
    {
        public static bool IsJson(string contentType)
        {
            if (string.IsNullOrEmpty(contentType)) return false;
            var type = contentType.Split(';')[0].Trim().ToLowerInvariant();
            return type == "application/json" || type == "text/json" || type.EndsWith("+json");
        }
    }
}

namespace Nancy.Serialization.JsonNet
{
    public class JsonNetSerializer : ISerializer
    {
        private readonly JsonSerializer _serializer;

        public JsonNetSerializer() : this(JsonSerializer.CreateDefault()) { }
        public JsonNetSerializer(JsonSerializer serializer) { _serializer = serializer; }

        public bool CanSerialize(string contentType) => Nancy.Responses.JsonContent.IsJson(contentType);

        public void Serialize<TModel>(string contentType, TModel model, Stream outputStream)
        {
            var writer = new StreamWriter(outputStream, new UTF8Encoding(false));
            _serializer.Serialize(writer, model);
            writer.Flush();
        }
    }
}

namespace Nancy.Responses.Negotiation
{
    public class NegotiationContext
    {
        public Dictionary<string, Func<dynamic>> MediaRangeModelMappings { get; } = new Dictionary<string, Func<dynamic>>(StringComparer.OrdinalIgnoreCase);
        public dynamic DefaultModel { get; set; }
        public string ViewName { get; set; }
        public HttpStatusCode? StatusCode { get; set; }

        public dynamic GetModelForMediaRange(string mediaRange)
            => MediaRangeModelMappings.TryGetValue(mediaRange, out var f) ? f() : DefaultModel;
    }

    public class Negotiator
    {
        public Negotiator(NancyContext context)
        {
            Context = context ?? new NancyContext();
            NegotiationContext = Context.NegotiationContext = new NegotiationContext();
        }

        public NancyContext Context { get; }
        public NegotiationContext NegotiationContext { get; }

        public Negotiator WithMediaRangeModel(string range, Func<dynamic> modelFactory) { NegotiationContext.MediaRangeModelMappings[range] = modelFactory; return this; }
        public Negotiator WithView(string viewName) { NegotiationContext.ViewName = viewName; return this; }
        public Negotiator WithStatusCode(HttpStatusCode statusCode) { NegotiationContext.StatusCode = statusCode; return this; }
    }

    public interface IResponseProcessor
    {
        /// <summary>Whether this processor produces the (lower-case) media range for the model.</summary>
        bool CanProcess(string mediaRange, dynamic model, NancyContext context);
        Response Process(string mediaRange, dynamic model, NancyContext context);
    }

    internal static class Ranges
    {
        public static bool Covers(string accept, string type)
        {
            if (accept == "*/*" || accept == "*") return true;
            var a = accept.Split('/'); var t = type.Split('/');
            return a.Length == 2 && t.Length == 2 && a[0] == t[0] && (a[1] == "*" || a[1] == t[1]);
        }
    }

    /// <summary>Passes through a route result that already is a Response.</summary>
    public class ResponseProcessor : IResponseProcessor
    {
        public bool CanProcess(string mediaRange, dynamic model, NancyContext context) => model is Response;
        public Response Process(string mediaRange, dynamic model, NancyContext context) => (Response)model;
    }

    public class JsonProcessor : IResponseProcessor
    {
        private readonly ISerializer _serializer;

        public JsonProcessor(IEnumerable<ISerializer> serializers)
        {
            _serializer = serializers.FirstOrDefault(s => s.CanSerialize("application/json")) ?? new Nancy.Serialization.JsonNet.JsonNetSerializer();
        }

        public bool CanProcess(string mediaRange, dynamic model, NancyContext context)
            => mediaRange != "*/*" && (Nancy.Responses.JsonContent.IsJson(mediaRange) || Ranges.Covers(mediaRange, "application/json"));

        public Response Process(string mediaRange, dynamic model, NancyContext context)
            => new Nancy.Responses.JsonResponse((object)model, _serializer);
    }

    /// <summary>Renders the negotiated view as text/html; the default for any range that allows HTML.</summary>
    public class ViewProcessor : IResponseProcessor
    {
        private readonly IViewRenderer _renderer;
        public ViewProcessor(IViewRenderer renderer) { _renderer = renderer; }

        public bool CanProcess(string mediaRange, dynamic model, NancyContext context)
            => context.NegotiationContext?.ViewName != null && Ranges.Covers(mediaRange, "text/html");

        public Response Process(string mediaRange, dynamic model, NancyContext context)
            => _renderer.RenderView(context, context.NegotiationContext.ViewName, (object)model);
    }

    /// <summary>Nancy's XML processor, named only where the engine removes it from the defaults; the stand-in's defaults leave it out.</summary>
    public class XmlProcessor { }

    /// <summary>Picks a processor by the request's Accept ranges (best first) and applies the negotiator's status code.</summary>
    public class DefaultResponseNegotiator
    {
        private readonly IList<IResponseProcessor> _processors;
        private readonly AcceptHeaderCoercionConventions _coercion;

        public DefaultResponseNegotiator(IEnumerable<IResponseProcessor> processors, AcceptHeaderCoercionConventions coercionConventions)
        {
            _processors = processors.ToList();
            _coercion = coercionConventions ?? new AcceptHeaderCoercionConventions();
        }

        public Response NegotiateResponse(dynamic routeResult, NancyContext context)
        {
            object result = routeResult;
            if (result is Response direct) return direct;

            NegotiationContext negotiation;
            if (result is Negotiator negotiator) negotiation = negotiator.NegotiationContext;
            else
            {
                negotiation = context.NegotiationContext ?? new NegotiationContext();
                negotiation.DefaultModel = result;
            }
            context.NegotiationContext = negotiation;

            IEnumerable<Tuple<string, decimal>> accept = context.Request?.Accept ?? new[] { Tuple.Create("*/*", 1m) };
            foreach (var convention in _coercion) accept = convention(accept, context);
            var ranges = accept.Where(a => a.Item2 > 0).Select(a => a.Item1).ToList();
            ranges.Add("*/*"); // anything else falls back to HTML (or JSON when there is no view)

            Response response = null;
            foreach (var range in ranges)
            {
                foreach (var processor in _processors)
                {
                    var typed = range == "*/*" || range.EndsWith("/*") ? (range.StartsWith("application") ? "application/json" : "text/html") : range;
                    dynamic model = negotiation.GetModelForMediaRange(typed);
                    if (!processor.CanProcess(range, model, context)) continue;
                    response = processor.Process(range, model, context);
                    break;
                }
                if (response != null) break;
            }
            if (response == null)
            {
                var json = _processors.OfType<JsonProcessor>().FirstOrDefault()
                           ?? new JsonProcessor(new ISerializer[0]);
                response = json.Process("application/json", negotiation.GetModelForMediaRange("application/json"), context);
            }

            if (negotiation.StatusCode.HasValue) response.StatusCode = negotiation.StatusCode.Value;
            response.Headers["Vary"] = "Accept";
            return response;
        }
    }
}

// Stand-in for Nancy 1.x: conventions, status-code handlers, view location (embedded resources)
// and a small "super simple" view renderer (@Model, @Each/@Current, @If/@IfNot, @Master/@Section).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;

namespace Nancy.Conventions
{
    public class StaticContentsConventions : List<Func<NancyContext, string, Response>> { }

    public class AcceptHeaderCoercionConventions : List<Func<IEnumerable<Tuple<string, decimal>>, NancyContext, IEnumerable<Tuple<string, decimal>>>> { }

    public class NancyConventions
    {
        public StaticContentsConventions StaticContentsConventions { get; set; } = new StaticContentsConventions();
        public AcceptHeaderCoercionConventions AcceptHeaderCoercionConventions { get; set; } = new AcceptHeaderCoercionConventions();
    }
}

namespace Nancy.ErrorHandling
{
    public interface IStatusCodeHandler
    {
        bool HandlesStatusCode(HttpStatusCode statusCode, NancyContext context);
        void Handle(HttpStatusCode statusCode, NancyContext context);
    }
}

namespace Nancy.ViewEngines
{
    public interface IViewLocationProvider
    {
        /// <summary>The template text of the named view (path segments separated by '/'), or null.</summary>
        string GetViewTemplate(string viewName);
    }

    internal static class ViewExtensions
    {
        public static readonly string[] All = { "sshtml", "html", "htm" };
    }

    /// <summary>Views embedded as manifest resources under a root namespace per assembly.</summary>
    public class ResourceViewLocationProvider : IViewLocationProvider
    {
        public static IDictionary<Assembly, string> RootNamespaces = new Dictionary<Assembly, string>();

        public string GetViewTemplate(string viewName)
        {
            var dotted = viewName.Replace('/', '.').Replace('\\', '.');
            foreach (var pair in RootNamespaces.ToList())
            {
                var names = pair.Key.GetManifestResourceNames();
                foreach (var ext in ViewExtensions.All)
                {
                    var exact = pair.Value + "." + dotted + "." + ext;
                    var name = names.FirstOrDefault(n => n.Equals(exact, StringComparison.OrdinalIgnoreCase))
                               ?? names.FirstOrDefault(n => n.StartsWith(pair.Value + ".", StringComparison.OrdinalIgnoreCase)
                                                            && n.EndsWith("." + dotted + "." + ext, StringComparison.OrdinalIgnoreCase));
                    if (name == null) continue;
                    using (var reader = new StreamReader(pair.Key.GetManifestResourceStream(name), Encoding.UTF8))
                        return reader.ReadToEnd();
                }
            }
            return null;
        }
    }

    public interface IViewRenderer
    {
        Response RenderView(NancyContext context, string viewName, object model = null);
    }

    public class DefaultViewRenderer : IViewRenderer
    {
        private readonly IViewLocationProvider _locator;
        public DefaultViewRenderer(IViewLocationProvider locator) { _locator = locator; }

        public Response RenderView(NancyContext context, string viewName, object model = null)
        {
            var template = _locator.GetViewTemplate(viewName);
            string html;
            if (template == null)
            {
                // no such view: show the model itself so the page is still useful
                html = "<!DOCTYPE html><html><head><title>" + WebUtility.HtmlEncode(viewName) + "</title></head><body><pre>"
                       + WebUtility.HtmlEncode(JsonConvert.SerializeObject(model, Formatting.Indented)) + "</pre></body></html>";
            }
            else
                html = Render(template, model);
            return new TextResponse(html, "text/html");
        }

        private static readonly Regex MasterRx = new Regex(@"@Master\['(?<name>[^']+)'\];?");
        private static readonly Regex SectionRx = new Regex(@"@Section\['(?<name>[^']+)'\];?(?<body>.*?)@EndSection;?", RegexOptions.Singleline);
        private static readonly Regex SectionSlotRx = new Regex(@"@Section\['(?<name>[^']+)'\];?");
        private static readonly Regex EachRx = new Regex(@"@Each(?:\.(?<path>[\w.]+))?;?(?<body>.*?)@EndEach;?", RegexOptions.Singleline);
        private static readonly Regex IfRx = new Regex(@"@(?<not>IfNot|If)\.(?<root>Model|Current)(?:\.(?<path>[\w.]+))?;?(?<body>.*?)@EndIf;?", RegexOptions.Singleline);
        private static readonly Regex ValueRx = new Regex(@"@(?<raw>!)?(?<root>Model|Current)(?:\.(?<path>\w+(?:\.\w+)*))?;?");

        private string Render(string template, object model)
        {
            var master = MasterRx.Match(template);
            if (master.Success)
            {
                var sections = SectionRx.Matches(template).Cast<Match>()
                    .GroupBy(m => m.Groups["name"].Value).ToDictionary(g => g.Key, g => g.First().Groups["body"].Value);
                var masterTemplate = _locator.GetViewTemplate(master.Groups["name"].Value) ?? "";
                template = SectionSlotRx.Replace(masterTemplate, m => sections.TryGetValue(m.Groups["name"].Value, out var body) ? body : "");
            }

            template = EachRx.Replace(template, m =>
            {
                var items = m.Groups["path"].Success ? Lookup(model, m.Groups["path"].Value.Split('.').Skip(1)) : model;
                if (!(items is IEnumerable enumerable) || items is string) return "";
                var sb = new StringBuilder();
                foreach (var item in enumerable)
                    sb.Append(Substitute(item, model, m.Groups["body"].Value));
                return sb.ToString();
            });

            return Substitute(null, model, template);
        }

        private static string Substitute(object current, object model, string text)
        {
            text = IfRx.Replace(text, m =>
            {
                var root = m.Groups["root"].Value == "Model" ? model : current;
                var value = m.Groups["path"].Success ? LookupCondition(root, m.Groups["path"].Value.Split('.')) : root;
                bool truth = IsTrue(value);
                if (m.Groups["not"].Value == "IfNot") truth = !truth;
                return truth ? m.Groups["body"].Value : "";
            });
            return ValueRx.Replace(text, m =>
            {
                var root = m.Groups["root"].Value == "Model" ? model : current;
                if (m.Groups["root"].Value == "Current" && current == null) return m.Value;
                var value = m.Groups["path"].Success ? Lookup(root, m.Groups["path"].Value.Split('.')) : root;
                var s = Format(value);
                return m.Groups["raw"].Success ? s : WebUtility.HtmlEncode(s);
            });
        }

        private static string Format(object value)
        {
            if (value == null) return "";
            if (value is string s) return s;
            if (value is IFormattable || value.GetType().IsPrimitive || value is Enum) return value.ToString();
            var str = value.ToString();
            return str == value.GetType().ToString() ? JsonConvert.SerializeObject(value, Formatting.Indented, new Newtonsoft.Json.Converters.StringEnumConverter()) : str;
        }

        private static bool IsTrue(object value)
        {
            switch (value)
            {
                case null: return false;
                case bool b: return b;
                case string s: return s.Length > 0;
                case IEnumerable e: return e.Cast<object>().Any();
                default: return true;
            }
        }

        // "@If.HasItems" tests a non-empty "Items" collection when there is no "HasItems" member
        private static object LookupCondition(object root, string[] path)
        {
            var value = Lookup(root, path, out bool found);
            if (found) return value;
            var last = path[path.Length - 1];
            if (last.StartsWith("Has") && last.Length > 3)
                return Lookup(root, path.Take(path.Length - 1).Concat(new[] { last.Substring(3) }), out _);
            return null;
        }

        private static object Lookup(object root, IEnumerable<string> path) => Lookup(root, path, out _);

        private static object Lookup(object root, IEnumerable<string> path, out bool found)
        {
            found = true;
            var value = root;
            foreach (var name in path)
            {
                if (value == null) { found = false; return null; }
                if (value is Newtonsoft.Json.Linq.JObject jo) { value = jo[name]; continue; }
                if (value is IDictionary<string, object> dict) { found = dict.TryGetValue(name, out value); if (!found) return null; continue; }
                if (value is IDictionary legacy) { found = legacy.Contains(name); value = found ? legacy[name] : null; if (!found) return null; continue; }
                var type = value.GetType();
                var prop = type.GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (prop != null && prop.GetIndexParameters().Length == 0) { value = prop.GetValue(value); continue; }
                var field = type.GetField(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (field != null) { value = field.GetValue(value); continue; }
                found = false;
                return null;
            }
            return value;
        }
    }
}

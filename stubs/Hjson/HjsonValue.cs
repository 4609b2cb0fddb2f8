// Stand-in for the Hjson library (namespace Hjson), which NuGet does not serve: reading and writing.
// HjsonValue loads/parses Hjson (quoteless keys and strings, # // /* */ comments, ''' multi-line strings,
// optional commas, optional root braces; JSON is a subset) and saves Hjson; with HjsonOptions.KeepWsc an
// object's comments are read into WscJsonObject and written back beside their keys.
// JsonValue.ToString(Stringify.Plain/Formatted) writes JSON through Newtonsoft.Json.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;

namespace Hjson
{
    public class HjsonOptions
    {
        /// <summary>Read comments into Wsc objects/arrays, and write them back.</summary>
        public bool KeepWsc { get; set; }

        /// <summary>Write the braces of a root object (false: a rootless "key: value" document).</summary>
        public bool EmitRootBraces { get; set; } = true;
    }

    public static class HjsonValue
    {
        public static JsonValue Load(Stream stream, HjsonOptions options = null)
        {
            using (var reader = new StreamReader(stream, Encoding.UTF8, true, 4096, true)) return Load(reader, options);
        }

        public static JsonValue Load(TextReader reader, HjsonOptions options = null)
            => Parse(reader.ReadToEnd(), options);

        public static JsonValue Parse(string text, HjsonOptions options = null)
            => new HjsonParser(text ?? throw new ArgumentNullException(nameof(text)), options?.KeepWsc ?? false).Root();

        public static void Save(JsonValue value, Stream stream, HjsonOptions options = null)
        {
            using (var writer = new StreamWriter(stream, new UTF8Encoding(false), 4096, true))
                writer.Write(SaveAsString(value, options) + Environment.NewLine);
        }

        public static string SaveAsString(JsonValue value, HjsonOptions options = null)
            => HjsonWriter.Write(value, options ?? new HjsonOptions());

        // ---- shared by reader and writer: what a quoteless text reads back as ----

        private static readonly Regex NumberPattern = new Regex(@"^-?(0|[1-9][0-9]*)(\.[0-9]+)?([eE][+-]?[0-9]+)?$");

        /// <summary>true/false/null or a number; <paramref name="value"/> is null for null.</summary>
        internal static bool TryLiteral(string text, out JsonValue value)
        {
            value = null;
            switch (text)
            {
                case "true": value = true; return true;
                case "false": value = false; return true;
                case "null": return true;
            }
            if (!NumberPattern.IsMatch(text)) return false;
            if (text.IndexOfAny(new[] { '.', 'e', 'E' }) < 0 && long.TryParse(text, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out var l))
                value = l;
            else
                value = double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
            return true;
        }

        /// <summary>Where a quoteless value may end early: at , } ] # // /* (or the end of the line).</summary>
        internal static bool IsStop(string s, int i)
            => i >= s.Length || s[i] == '\n' || s[i] == '\r' || s[i] == ',' || s[i] == '}' || s[i] == ']' || s[i] == '#'
               || (s[i] == '/' && i + 1 < s.Length && (s[i + 1] == '/' || s[i + 1] == '*'));
    }

    internal sealed class HjsonParser
    {
        private readonly string _s;
        private readonly bool _wsc;
        private int _p;

        public HjsonParser(string text, bool wsc)
        {
            _s = text;
            _wsc = wsc;
            if (_s.Length > 0 && _s[0] == '\uFEFF') _p = 1;
        }

        private char Cur => _p < _s.Length ? _s[_p] : '\0';
        private bool AtEnd => _p >= _s.Length;
        private bool At(string token) => string.CompareOrdinal(_s, _p, token, 0, token.Length) == 0;

        private ArgumentException Error(string message)
        {
            int line = 1, column = 1;
            for (int i = 0; i < _p && i < _s.Length; i++)
                if (_s[i] == '\n') { line++; column = 1; } else column++;
            return new ArgumentException($"{message} at line {line}, column {column}");
        }

        public JsonValue Root()
        {
            int start = _p;
            SkipWhite();
            if (Cur == '{' || Cur == '[')
            {
                var pre = Comment(start, _p, -1);
                var value = Value();
                SkipWhite();
                if (!AtEnd) throw Error("Syntax error, found trailing characters");
                if (value is WscJsonObject wo && pre.Length > 0)
                    wo.Comments[""] = pre + (wo.Comments.TryGetValue("", out var h) && h.Length > 0 && h[0] != '\n' ? "\n" : "") + h;
                return value;
            }
            _p = start;
            try
            {
                return Object(rootless: true);
            }
            catch (ArgumentException objectError)
            {
                // not a rootless object: a single value such as "5" or "text"; else the object's error stands
                _p = start;
                SkipWhite();
                try
                {
                    var value = Value();
                    SkipWhite();
                    if (AtEnd) return value;
                }
                catch (ArgumentException) { }
                throw objectError;
            }
        }

        private void SkipWhite()
        {
            while (_p < _s.Length)
            {
                if (char.IsWhiteSpace(Cur)) _p++;
                else if (Cur == '#' || At("//")) { while (_p < _s.Length && _s[_p] != '\n') _p++; }
                else if (At("/*"))
                {
                    int end = _s.IndexOf("*/", _p + 2, StringComparison.Ordinal);
                    if (end < 0) throw Error("Unterminated /* comment");
                    _p = end + 2;
                }
                else break;
            }
        }

        /// <summary>Whitespace and comments between two items, without the separating comma, one line per line, its indentation removed.</summary>
        private string Comment(int from, int to, int comma)
        {
            var raw = comma < 0 ? _s.Substring(from, to - from) : _s.Substring(from, comma - from) + _s.Substring(comma + 1, to - comma - 1);
            var lines = raw.Replace("\r", "").Split('\n').Select(l => l.TrimStart()).ToList();
            if (lines.Count > 1 && lines[lines.Count - 1].Length == 0) lines.RemoveAt(lines.Count - 1);
            return string.Join("\n", lines);
        }

        /// <summary>Skips whitespace, comments and one optional comma after an item; returns its comment.</summary>
        private string AfterItem()
        {
            int from = _p, comma = -1;
            SkipWhite();
            if (Cur == ',')
            {
                comma = _p++;
                SkipWhite();
            }
            return _wsc ? Comment(from, _p, comma) : null;
        }

        private JsonValue Value()
        {
            switch (Cur)
            {
                case '{': _p++; return Object(rootless: false);
                case '[': return Array();
                case '"': return new JsonPrimitive(QuotedString());
                case '\'': return new JsonPrimitive(At("'''") ? MultilineString() : QuotedString());
                default: return QuotelessValue();
            }
        }

        private JsonObject Object(bool rootless)
        {
            var obj = _wsc ? new WscJsonObject() : new JsonObject();
            int from = _p;
            SkipWhite();
            if (obj is WscJsonObject w0) w0.Comments[""] = Comment(from, _p, -1);
            while (true)
            {
                if (rootless ? AtEnd : Cur == '}')
                {
                    if (!rootless) _p++;
                    return obj;
                }
                if (AtEnd) throw Error("End of input while parsing an object (missing '}')");
                var key = Key();
                SkipWhite();
                if (Cur != ':') throw Error($"Expected ':' instead of '{Cur}'");
                _p++;
                SkipWhite();
                if (AtEnd) throw Error($"Missing the value of '{key}'");
                obj[key] = Value();
                var comment = AfterItem();
                if (obj is WscJsonObject w) w.Comments[key] = comment;
            }
        }

        private JsonArray Array()
        {
            _p++;
            var array = new JsonArray();
            SkipWhite();
            while (Cur != ']')
            {
                if (AtEnd) throw Error("End of input while parsing an array (missing ']')");
                array.Add(Value());
                AfterItem();
            }
            _p++;
            return array;
        }

        private string Key()
        {
            if (Cur == '"' || Cur == '\'') return QuotedString();
            int start = _p;
            while (!AtEnd && !char.IsWhiteSpace(Cur) && ",:[]{}".IndexOf(Cur) < 0) _p++;
            if (_p == start) throw Error($"Found '{Cur}' where a key name was expected");
            return _s.Substring(start, _p - start);
        }

        private string QuotedString()
        {
            char quote = _s[_p++];
            var sb = new StringBuilder();
            while (true)
            {
                if (AtEnd || Cur == '\n' || Cur == '\r') throw Error("Unterminated string");
                char c = _s[_p++];
                if (c == quote) return sb.ToString();
                if (c != '\\') { sb.Append(c); continue; }
                if (AtEnd) throw Error("Unterminated string");
                c = _s[_p++];
                switch (c)
                {
                    case 'b': sb.Append('\b'); break;
                    case 'f': sb.Append('\f'); break;
                    case 'n': sb.Append('\n'); break;
                    case 'r': sb.Append('\r'); break;
                    case 't': sb.Append('\t'); break;
                    case 'u':
                        if (_p + 4 > _s.Length || !int.TryParse(_s.Substring(_p, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var code))
                            throw Error("Bad \\u escape");
                        sb.Append((char)code);
                        _p += 4;
                        break;
                    case '"': case '\'': case '\\': case '/': sb.Append(c); break;
                    default: throw Error($"Bad escape \\{c}");
                }
            }
        }

        /// <summary>'''...''': the column of the opening quotes is removed from each line, as are the line breaks after the opening and before the closing quotes.</summary>
        private string MultilineString()
        {
            int indent = _p - (_s.LastIndexOf('\n', Math.Max(_p - 1, 0)) + 1);
            _p += 3;
            while (Cur == ' ' || Cur == '\t' || Cur == '\r') _p++;
            bool lineStart = false;
            if (Cur == '\n') { _p++; lineStart = true; }
            var sb = new StringBuilder();
            while (true)
            {
                if (lineStart)
                {
                    for (int i = 0; i < indent && (Cur == ' ' || Cur == '\t'); i++) _p++;
                    lineStart = false;
                }
                if (AtEnd) throw Error("Unterminated multi-line string");
                if (At("'''")) break;
                char c = _s[_p++];
                if (c == '\n') lineStart = true;
                if (c != '\r') sb.Append(c);
            }
            _p += 3;
            var text = sb.ToString();
            int lastBreak = text.LastIndexOf('\n');
            if (lastBreak >= 0 && text.Substring(lastBreak + 1).Trim(' ', '\t').Length == 0) text = text.Substring(0, lastBreak);
            return text;
        }

        /// <summary>true/false/null/a number (which may be followed by , } ] or a comment), else a string to the end of the line.</summary>
        private JsonValue QuotelessValue()
        {
            if (AtEnd || "{}[],:".IndexOf(Cur) >= 0) throw Error($"Found '{Cur}' where a value was expected");
            int start = _p;
            while (true)
            {
                if (HjsonValue.IsStop(_s, _p))
                {
                    var text = _s.Substring(start, _p - start).Trim();
                    if (HjsonValue.TryLiteral(text, out var literal)) return literal;
                    if (AtEnd || Cur == '\n' || Cur == '\r') return new JsonPrimitive(text);
                }
                _p++;
            }
        }
    }

    internal sealed class HjsonWriter
    {
        private const string Indent = "  ";
        private static readonly string NL = Environment.NewLine;
        private readonly StringBuilder _sb = new StringBuilder();
        private readonly bool _wsc;

        private HjsonWriter(bool wsc) => _wsc = wsc;

        public static string Write(JsonValue value, HjsonOptions options)
        {
            var writer = new HjsonWriter(options.KeepWsc);
            if (value is JsonObject obj && !options.EmitRootBraces) writer.ObjectBody(obj, "", rootless: true);
            else writer.Value(value, "", afterKey: false, noQuoteless: false);
            return writer._sb.ToString();
        }

        private void Value(JsonValue value, string indent, bool afterKey, bool noQuoteless)
        {
            string space = afterKey ? " " : "";
            switch (value)
            {
                case null: _sb.Append(space).Append("null"); break;
                case JsonObject obj: _sb.Append(space).Append('{'); ObjectBody(obj, indent, rootless: false); break;
                case JsonArray array: _sb.Append(space).Append('['); ArrayBody(array, indent); break;
                case JsonPrimitive p when p.Value is string s: String(s, indent, afterKey, noQuoteless); break;
                case JsonPrimitive p: _sb.Append(space).Append(Scalar(p.Value)); break;
            }
        }

        private static string Scalar(object value)
        {
            switch (value)
            {
                case bool b: return b ? "true" : "false";
                case double d: return double.IsNaN(d) || double.IsInfinity(d) ? "null" : d.ToString("R", CultureInfo.InvariantCulture);
                default: return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        private void ObjectBody(JsonObject obj, string indent, bool rootless)
        {
            var wsc = _wsc ? obj as WscJsonObject : null;
            string inner = rootless ? indent : indent + Indent;
            string header = null;
            wsc?.Comments.TryGetValue("", out header);
            var keys = obj.Keys;
            if (!rootless && keys.Count == 0 && string.IsNullOrEmpty(header)) { _sb.Append('}'); return; }
            Comment(header, inner, sameLine: !rootless);
            bool any = _sb.Length > 0;
            foreach (var key in keys)
            {
                if (any) _sb.Append(NL);
                any = true;
                string comment = null;
                wsc?.Comments.TryGetValue(key, out comment);
                _sb.Append(inner).Append(Key(key)).Append(':');
                Value(obj[key], inner, afterKey: true, noQuoteless: SameLineText(comment));
                Comment(comment, inner, sameLine: true);
            }
            if (!rootless) _sb.Append(NL).Append(indent).Append('}');
        }

        private void ArrayBody(JsonArray array, string indent)
        {
            string inner = indent + Indent;
            if (array.Count == 0) { _sb.Append(']'); return; }
            foreach (var item in array)
            {
                _sb.Append(NL).Append(inner);
                Value(item, inner, afterKey: false, noQuoteless: false);
            }
            _sb.Append(NL).Append(indent).Append(']');
        }

        /// <summary>A comment's first line goes on the current line; the others on lines of their own.</summary>
        private void Comment(string comment, string indent, bool sameLine)
        {
            if (string.IsNullOrEmpty(comment)) return;
            var lines = comment.Split('\n');
            if (lines[0].Length > 0) _sb.Append(sameLine ? " " : "").Append(lines[0]);
            for (int i = 1; i < lines.Length; i++)
            {
                _sb.Append(NL);
                if (lines[i].Length > 0) _sb.Append(indent).Append(lines[i]);
            }
        }

        // a quoteless string would swallow a comment that follows on its line
        private static bool SameLineText(string comment) => !string.IsNullOrEmpty(comment) && comment.Split('\n')[0].Length > 0;

        private void String(string s, string indent, bool afterKey, bool noQuoteless)
        {
            if (!noQuoteless && CanBeQuoteless(s))
            {
                _sb.Append(afterKey ? " " : "").Append(s);
            }
            else if (s.Contains('\n') && !s.Contains("'''") && s.All(c => c >= ' ' || c == '\n' || c == '\t'))
            {
                string inner = afterKey ? indent + Indent : indent;
                if (afterKey) _sb.Append(NL).Append(inner);
                _sb.Append("'''");
                foreach (var line in s.Split('\n'))
                {
                    _sb.Append(NL);
                    if (line.Length > 0) _sb.Append(inner).Append(line);
                }
                _sb.Append(NL).Append(inner).Append("'''");
            }
            else
            {
                _sb.Append(afterKey ? " " : "").Append(JsonConvert.ToString(s));
            }
        }

        private static bool StartsLikeComment(string s) => s.StartsWith("#") || s.StartsWith("//") || s.StartsWith("/*");

        private static bool CanBeQuoteless(string s)
        {
            if (s.Length == 0 || char.IsWhiteSpace(s[0]) || char.IsWhiteSpace(s[s.Length - 1])) return false;
            if (s.Any(c => c < ' ' || c == '\u2028' || c == '\u2029') || "{}[],:\"'".IndexOf(s[0]) >= 0 || StartsLikeComment(s)) return false;
            // it must not read back as true/false/null or a number
            for (int i = 1; i <= s.Length; i++)
                if (HjsonValue.IsStop(s, i) && HjsonValue.TryLiteral(s.Substring(0, i).Trim(), out _)) return false;
            return true;
        }

        private static string Key(string key)
        {
            bool plain = key.Length > 0 && !StartsLikeComment(key) && "\"'".IndexOf(key[0]) < 0
                         && key.All(c => c > ' ' && ",:[]{}".IndexOf(c) < 0 && !char.IsWhiteSpace(c));
            return plain ? key : JsonConvert.ToString(key);
        }
    }

    /// <summary>JSON output (Stringify.Plain / Formatted) through Newtonsoft.Json's writer.</summary>
    internal static class JsonText
    {
        public static string Write(JsonValue value, bool indented)
        {
            var sw = new StringWriter(CultureInfo.InvariantCulture);
            using (var writer = new JsonTextWriter(sw) { Formatting = indented ? Formatting.Indented : Formatting.None })
                Write(writer, value);
            return sw.ToString();
        }

        private static void Write(JsonWriter writer, JsonValue value)
        {
            switch (value)
            {
                case null:
                    writer.WriteNull();
                    break;
                case JsonObject obj:
                    writer.WriteStartObject();
                    foreach (var item in obj)
                    {
                        writer.WritePropertyName(item.Key);
                        Write(writer, item.Value);
                    }
                    writer.WriteEndObject();
                    break;
                case JsonArray array:
                    writer.WriteStartArray();
                    foreach (var item in array) Write(writer, item);
                    writer.WriteEndArray();
                    break;
                default:
                    var v = ((JsonPrimitive)value).Value;
                    if (v is double d && (double.IsNaN(d) || double.IsInfinity(d))) writer.WriteNull();
                    else writer.WriteValue(v);
                    break;
            }
        }
    }
}

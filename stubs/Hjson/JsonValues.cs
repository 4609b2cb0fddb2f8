// Stand-in for the Hjson library (namespace Hjson), which NuGet does not serve: the value model.
// JsonValue (null stands for JSON null), JsonPrimitive, JsonObject (keys keep their order), JsonArray,
// and WscJsonObject, which also carries the whitespace and comments read with HjsonOptions.KeepWsc.
// Plus the JsonUtil query helpers (Qb, Qi, Qd, Qs, Qstr).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace Hjson
{
    public enum JsonType { String, Number, Object, Array, Boolean, Unknown }

    public enum Stringify { Plain, Formatted, Hjson }

    public abstract class JsonValue
    {
        public abstract JsonType JsonType { get; }

        public virtual int Count => throw new InvalidOperationException("Count is only defined for objects and arrays.");

        public virtual JsonValue this[int index]
        {
            get => throw new InvalidOperationException("This value is not an array.");
            set => throw new InvalidOperationException("This value is not an array.");
        }

        public virtual JsonValue this[string key]
        {
            get => throw new InvalidOperationException("This value is not an object.");
            set => throw new InvalidOperationException("This value is not an object.");
        }

        public virtual bool ContainsKey(string key) => throw new InvalidOperationException("This value is not an object.");

        public override string ToString() => ToString(Stringify.Hjson);

        public string ToString(Stringify format)
        {
            switch (format)
            {
                case Stringify.Hjson: return HjsonValue.SaveAsString(this);
                default: return JsonText.Write(this, format == Stringify.Formatted);
            }
        }

        public static implicit operator JsonValue(bool value) => new JsonPrimitive(value);
        public static implicit operator JsonValue(int value) => new JsonPrimitive(value);
        public static implicit operator JsonValue(long value) => new JsonPrimitive(value);
        public static implicit operator JsonValue(double value) => new JsonPrimitive(value);
        public static implicit operator JsonValue(decimal value) => new JsonPrimitive(value);
        public static implicit operator JsonValue(string value) => value == null ? null : new JsonPrimitive(value);
    }

    public class JsonPrimitive : JsonValue
    {
        public JsonPrimitive(string value) => Value = value ?? throw new ArgumentNullException(nameof(value));
        public JsonPrimitive(bool value) => Value = value;
        public JsonPrimitive(int value) => Value = (long)value;
        public JsonPrimitive(long value) => Value = value;
        public JsonPrimitive(double value) => Value = value;
        public JsonPrimitive(decimal value) => Value = value;

        internal object Value { get; }

        public override JsonType JsonType
            => Value is string ? JsonType.String : Value is bool ? JsonType.Boolean : JsonType.Number;
    }

    public class JsonObject : JsonValue, IDictionary<string, JsonValue>
    {
        private readonly Dictionary<string, JsonValue> _map = new Dictionary<string, JsonValue>();
        /// <summary>Keys in the order they were added (or read).</summary>
        protected readonly List<string> KeyOrder = new List<string>();

        public JsonObject() { }

        public JsonObject(IEnumerable<KeyValuePair<string, JsonValue>> items)
        {
            foreach (var item in items) Add(item.Key, item.Value);
        }

        public override JsonType JsonType => JsonType.Object;
        public override int Count => _map.Count;

        public override JsonValue this[string key]
        {
            get => _map[key];
            set
            {
                if (!_map.ContainsKey(key)) KeyOrder.Add(key);
                _map[key] = value;
            }
        }

        public override bool ContainsKey(string key) => _map.ContainsKey(key);

        public void Add(string key, JsonValue value)
        {
            if (key == null) throw new ArgumentNullException(nameof(key));
            _map.Add(key, value);
            KeyOrder.Add(key);
        }

        public virtual bool Remove(string key)
        {
            KeyOrder.Remove(key);
            return _map.Remove(key);
        }

        public virtual void Clear()
        {
            _map.Clear();
            KeyOrder.Clear();
        }

        public bool TryGetValue(string key, out JsonValue value) => _map.TryGetValue(key, out value);

        /// <summary>Keys in order: those of the key order first, then any others.</summary>
        public ICollection<string> Keys => KeyOrder.Where(_map.ContainsKey).Distinct().Concat(_map.Keys.Except(KeyOrder)).ToList();
        public ICollection<JsonValue> Values => Keys.Select(k => _map[k]).ToList();

        public IEnumerator<KeyValuePair<string, JsonValue>> GetEnumerator()
            => Keys.Select(k => new KeyValuePair<string, JsonValue>(k, _map[k])).GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        bool ICollection<KeyValuePair<string, JsonValue>>.IsReadOnly => false;
        void ICollection<KeyValuePair<string, JsonValue>>.Add(KeyValuePair<string, JsonValue> item) => Add(item.Key, item.Value);
        bool ICollection<KeyValuePair<string, JsonValue>>.Contains(KeyValuePair<string, JsonValue> item)
            => _map.TryGetValue(item.Key, out var v) && Equals(v, item.Value);
        bool ICollection<KeyValuePair<string, JsonValue>>.Remove(KeyValuePair<string, JsonValue> item)
            => ((ICollection<KeyValuePair<string, JsonValue>>)this).Contains(item) && Remove(item.Key);
        void ICollection<KeyValuePair<string, JsonValue>>.CopyTo(KeyValuePair<string, JsonValue>[] array, int index)
            => this.ToList().CopyTo(array, index);
    }

    /// <summary>
    /// An object read with its whitespace and comments. Comments[""] is the text before the first key;
    /// Comments[key] is the text after that key's value (same line first, then the lines up to the next key).
    /// Removing a key hands the lines that followed it on to the key before it, so a comment that described
    /// the next key stays in place.
    /// </summary>
    public class WscJsonObject : JsonObject
    {
        public List<string> Order => KeyOrder;
        public Dictionary<string, string> Comments { get; } = new Dictionary<string, string>();

        public override bool Remove(string key)
        {
            int index = KeyOrder.IndexOf(key);
            if (index >= 0 && Comments.TryGetValue(key, out var comment))
            {
                int newline = comment.IndexOf('\n');
                if (newline >= 0)
                {
                    var previous = index > 0 ? KeyOrder[index - 1] : "";
                    Comments.TryGetValue(previous, out var before);
                    var moved = comment.Substring(newline);
                    // don't let the removed key's line leave two blank lines behind
                    if (before != null && before.EndsWith("\n") && moved.StartsWith("\n\n")) moved = moved.Substring(1);
                    Comments[previous] = (before ?? "") + moved;
                }
                Comments.Remove(key);
            }
            return base.Remove(key);
        }
    }

    public class JsonArray : JsonValue, IList<JsonValue>
    {
        private readonly List<JsonValue> _list = new List<JsonValue>();

        public JsonArray() { }
        public JsonArray(IEnumerable<JsonValue> items) => _list.AddRange(items);
        public JsonArray(params JsonValue[] items) : this((IEnumerable<JsonValue>)items) { }

        public override JsonType JsonType => JsonType.Array;
        public override int Count => _list.Count;

        public override JsonValue this[int index]
        {
            get => _list[index];
            set => _list[index] = value;
        }

        public void Add(JsonValue item) => _list.Add(item);
        public void Clear() => _list.Clear();
        public bool Contains(JsonValue item) => _list.Contains(item);
        public void CopyTo(JsonValue[] array, int index) => _list.CopyTo(array, index);
        public int IndexOf(JsonValue item) => _list.IndexOf(item);
        public void Insert(int index, JsonValue item) => _list.Insert(index, item);
        public bool Remove(JsonValue item) => _list.Remove(item);
        public void RemoveAt(int index) => _list.RemoveAt(index);
        bool ICollection<JsonValue>.IsReadOnly => false;
        public IEnumerator<JsonValue> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Query helpers: typed reads of values and of an object's keys.</summary>
    public static class JsonUtil
    {
        private static object Primitive(JsonValue value)
            => value is JsonPrimitive p ? p.Value : throw new InvalidOperationException($"Expected a primitive value, found {value?.JsonType.ToString() ?? "null"}.");

        public static bool Qb(this JsonValue value)
        {
            var v = Primitive(value);
            return v is string s ? bool.Parse(s.Trim()) : Convert.ToBoolean(v, CultureInfo.InvariantCulture);
        }

        public static int Qi(this JsonValue value) => Convert.ToInt32(Primitive(value), CultureInfo.InvariantCulture);
        public static double Qd(this JsonValue value) => Convert.ToDouble(Primitive(value), CultureInfo.InvariantCulture);

        /// <summary>The string of a string value, or the Hjson text of any other value.</summary>
        public static string Qs(this JsonValue value)
            => value == null ? null : value is JsonPrimitive p && p.Value is string s ? s : HjsonValue.SaveAsString(value);

        public static bool Qb(this JsonObject obj, string key, bool defaultValue = false)
            => obj.TryGetValue(key, out var v) && v != null ? v.Qb() : defaultValue;
        public static string Qstr(this JsonObject obj, string key, string defaultValue = "")
            => obj.TryGetValue(key, out var v) && v != null ? v.Qs() : defaultValue;
    }
}

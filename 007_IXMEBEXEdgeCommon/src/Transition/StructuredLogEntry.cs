using System;
using System.Collections.Generic;
using System.Linq;
using NLog;

namespace IXMEBEX.Edge.Common.Transition
{
    public static class StructuredLogExtensions
    {
        /// <summary>
        /// A log entry whose values are set by key and written, as "key=value" pairs after <paramref name="message"/>, when it is disposed;
        /// the keys in <paramref name="keyOrder"/> come first.
        /// </summary>
        public static StructuredLogEntry LogStructured(this ILogger logger, LogLevel level, string message, params string[] keyOrder)
            => new StructuredLogEntry(logger, level, message, keyOrder ?? new string[0]);
    }

    public sealed class StructuredLogEntry : IDisposable
    {
        private readonly ILogger _logger;
        private readonly LogLevel _level;
        private readonly string _message;
        private readonly string[] _keyOrder;
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        internal StructuredLogEntry(ILogger logger, LogLevel level, string message, string[] keyOrder)
        {
            _logger = logger;
            _level = level;
            _message = message;
            _keyOrder = keyOrder;
        }

        public object this[string key]
        {
            get => _values.TryGetValue(key, out var value) ? value : null;
            set => _values[key] = value;
        }

        private bool _written;

        public void Dispose()
        {
            if (!_written)
                Write();
        }

        /// <summary>Writes the entry now, with the values set so far.</summary>
        public void Write()
        {
            _written = true;
            if (!_logger.IsEnabled(_level))
                return;

            var keys = _keyOrder.Where(_values.ContainsKey).Concat(_values.Keys.Except(_keyOrder));
            var logEvent = LogEventInfo.Create(_level, _logger.Name,
                _message + " " + string.Join(" ", keys.Where(k => _values[k] != null).Select(k => $"{k}={_values[k]}")));
            foreach (var pair in _values)
                logEvent.Properties[pair.Key] = pair.Value;
            _logger.Log(logEvent);
        }
    }
}

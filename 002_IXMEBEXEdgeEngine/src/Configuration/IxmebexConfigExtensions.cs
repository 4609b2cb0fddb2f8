/*
 * Renders a configuration as readable Hjson with its shared key partly masked. The serializer
 * settings are built once in the static constructor: they skip null properties, write enums by
 * name and send NLog levels through the nested converter.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Helpers;
using Hjson;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.Text.RegularExpressions;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public static class IxmebexConfigExtensions
    {
        private static readonly JsonSerializerSettings _humanizeSerializer;

        static IxmebexConfigExtensions()
        {
            _humanizeSerializer = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore
            };
            _humanizeSerializer.Converters.Add(new StringEnumConverter());
            _humanizeSerializer.Converters.Add(new NlogLogLevelConverter());
        }

        public static string Humanize(this IIxmebexConfig config)
        {
            // Newtonsoft writes JSON, HjsonValue parses it, and ToString(Stringify.Hjson) rewrites
            // it as Hjson, which may leave strings unquoted.
            var json = HjsonValue.Parse(JsonConvert.SerializeObject(config, _humanizeSerializer))
                .ToString(Stringify.Hjson);

            // Group 1 keeps "SharedKey:", any spaces and any opening quote, and group 2 keeps any
            // closing quote and trailing spaces; for SharedKey: "abc123" only abc123 is replaced.
            var clearRegex = new Regex("(SharedKey:\\s*\"?)[^\"\\r\\n]+(\"?\\s*)$", RegexOptions.Multiline);

            return clearRegex.Replace(json, "${1}" + config.SharedKey.PartlyCensor('*') + "${2}");
        }

        private class NlogLogLevelConverter : JsonConverter
        {
            public override bool CanConvert(Type objectType)
            {
                return objectType == typeof(NLog.LogLevel);
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue,
                JsonSerializer serializer)
            {
                // A string token such as "Info" goes to LoggingHelpers.ParseLogLevel, a null token
                // gives null, and any other token type throws.
                switch (reader.TokenType)
                {
                    case JsonToken.String:
                        return LoggingHelpers.ParseLogLevel(reader.Value?.ToString());
                    case JsonToken.Null:
                        return null;
                    default:
                        throw new JsonSerializationException(string.Format("Cannot convert type {0} to LogLevel",
                            reader.TokenType));
                }
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                // The as cast yields null for a null or non-LogLevel value, and that is written as
                // JSON null.
                var logLevel = value as NLog.LogLevel;
                if (logLevel == null)
                {
                    writer.WriteNull();
                    return;
                }
                writer.WriteValue(logLevel.Name);
            }
        }
    }
}

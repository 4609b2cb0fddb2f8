/*
 * Reduces a server URL to the base path before its "dcahub" segment and exposes both that base and
 * the hub URI under it. The attribute makes Json.NET read and write it as the hub string.
 */
using System;
using System.Linq;
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Common.Helpers
{
    [JsonConverter(typeof(IxmebexHubServerUriConverter))]
    public class IxmebexHubServerUri
    {
        public const string DefaultIxmebexHubPath = "dcahub";

        public IxmebexHubServerUri(string url) : this(new Uri(url))
        {
        }

        public IxmebexHubServerUri(Uri url)
        {
            var baseUriString = string.Concat(url.Segments.TakeWhile(x => x.TrimEnd('/') != DefaultIxmebexHubPath));
            Base = new Uri(url, baseUriString.EndsWith("/") ? baseUriString : baseUriString + "/");
        }

        public Uri Base { get; }

        public Uri Hub => new Uri(Base, $"{DefaultIxmebexHubPath}/");

        public override string ToString()
        {
            return Hub.ToString();
        }

        private class IxmebexHubServerUriConverter : JsonConverter<IxmebexHubServerUri>
        {
            public override IxmebexHubServerUri ReadJson(JsonReader reader, Type objectType, IxmebexHubServerUri existingValue,
                bool hasExistingValue, JsonSerializer serializer)
            {
                // A non-string or blank JSON value gives null instead of an exception.
                if (!(reader.Value is string str) || string.IsNullOrWhiteSpace(str)) return null;
                return new IxmebexHubServerUri(str);
            }

            public override void WriteJson(JsonWriter writer, IxmebexHubServerUri value, JsonSerializer serializer)
            {
                // Writes the Hub form. Reading that back yields the same Base.
                writer.WriteValue(value.ToString());
            }
        }
    }
}

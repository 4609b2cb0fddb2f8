/*
 * Builds one shared JsonSerializer in the static constructor: dates are handled as UTC, null
 * properties are left out, and three converters handle scan intervals, IP addresses and IP
 * endpoints.
 */
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class SignalRDefaults
    {
        public static JsonSerializer JsonSerializer { get; }

        static SignalRDefaults()
        {
            JsonSerializer = new JsonSerializer()
            {
                DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Utc,
                NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
            };
            JsonSerializer.Converters.Add(new ScanIntervalsJsonConverter(ScanIntervalsJsonConverter.ValidationType.Loose));
            JsonSerializer.Converters.Add(new IpAddressJsonConverter());
            JsonSerializer.Converters.Add(new IpEndpointJsonConverter());
        }
    }
}

/*
 * Json.NET contract resolver that masks members marked with RedactInLogAttribute when objects are
 * serialized, by wrapping each such property's value provider. Only reading is changed;
 * deserialization writes values through untouched.
 */
using System.Reflection;
using IXMEBEX.Edge.Common;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace IXMEBEX.Edge.Engine.Helpers
{
    internal sealed class RedactingContractResolver : DefaultContractResolver
    {
        private const string RedactedToken = "***";

        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            var prop = base.CreateProperty(member, memberSerialization);
            if (member.GetCustomAttribute<RedactInLogAttribute>() != null)
            {
                prop.ValueProvider = new RedactingValueProvider(prop.ValueProvider);
            }
            return prop;
        }

        private sealed class RedactingValueProvider : IValueProvider
        {
            private readonly IValueProvider _inner;

            public RedactingValueProvider(IValueProvider inner)
            {
                _inner = inner ?? throw new System.ArgumentNullException(nameof(inner));
            }

            public object GetValue(object target)
            {
                var raw = _inner.GetValue(target);
                // Only non-empty strings are replaced by "***"; null, empty strings and values of
                // other types are written as they are, so a null marked value still shows as null.
                return raw is string s && !string.IsNullOrEmpty(s) ? RedactedToken : raw;
            }

            public void SetValue(object target, object value)
            {
                _inner.SetValue(target, value);
            }
        }
    }
}

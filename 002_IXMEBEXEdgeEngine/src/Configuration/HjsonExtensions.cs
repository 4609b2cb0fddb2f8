/*
 * Extension methods that read optional typed settings from an Hjson object, giving null or a
 * caller default when the key is absent.
 */
using System;
using Hjson;
using IXMEBEX.Edge.Engine.Helpers;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public static class HjsonExtensions
    {
        /// <summary>
        /// An absent key and a conversion that throws both give null, so callers cannot tell them
        /// apart; Qni and Qnb follow the same pattern.
        /// </summary>
        public static double? Qnd(this JsonObject json, string key)
        {
            try
            {
                return json.ContainsKey(key) ? (double?)json[key].Qd() : null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        public static int? Qni(this JsonObject json, string key)
        {
            try
            {
                return json.ContainsKey(key) ? (int?)json[key].Qi() : null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        public static bool? Qnb(this JsonObject json, string key)
        {
            try
            {
                return json.ContainsKey(key) ? (bool?)json[key].Qb() : null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// This has no try block, so a name that matches no enum member makes Enum.Parse throw.
        /// Matching ignores case, and an empty or whitespace value returns defaultValue.
        /// </summary>
        public static T? Qenum<T>(this JsonObject json, string key, T? defaultValue = null) where T : struct
        {
            if (!json.ContainsKey(key)) return defaultValue;
            var value = json.Qstr(key, "");
            return !string.IsNullOrWhiteSpace(value) ? (T)Enum.Parse(typeof(T), value, true) : defaultValue;
        }

        /// <summary>
        /// defaultValue applies only when the key is absent; a present key always goes to
        /// ParseLogLevel, even when its value is empty.
        /// </summary>
        public static NLog.LogLevel QLogLevel(this JsonObject json, string key, NLog.LogLevel defaultValue)
        {
            return json.ContainsKey(key) ? LoggingHelpers.ParseLogLevel(json.Qstr(key, "")) : defaultValue;
        }
    }
}

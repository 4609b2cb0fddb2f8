/*
 * Applies the configured SSL/TLS allow flags to the process-wide
 * ServicePointManager.SecurityProtocol, one protocol bit at a time. A null flag leaves that
 * protocol's current state untouched. Failures are logged rather than thrown, at Error when a
 * modern protocol could not be enabled or an old one could not be disabled. SetProtocols finishes
 * by logging the resulting set through ToDisplayName.
 */
using System;
using System.Linq;
using System.Net;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Configuration;
using NLog;
using ILogger = NLog.ILogger;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <see cref="SslProtocols">TLS 1.3 on .NET Framework</see>
    public static class TlsHelper
    {
        /// <summary>
        /// Declared as a constant so it can serve as a pattern in LogFailure's switch.
        /// </summary>
        public const SecurityProtocolType Tls13 = (SecurityProtocolType) 12288;

        /// <summary>
        /// Mask of every protocol bit this helper knows how to name. ToDisplayName reports any bits
        /// outside it as unknown.
        /// </summary>
        private static readonly SecurityProtocolType All = (SecurityProtocolType)16368;

        public static void SetProtocols(IIxmebexConfig config, Logger log)
        {
            // Order matters only for logging, because each call changes one bit independently of
            // the others.
            SetProtocol(log, SecurityProtocolType.Ssl3, config.AllowSSLv3);
            SetProtocol(log, SecurityProtocolType.Tls, config.AllowTLS10);
            SetProtocol(log, SecurityProtocolType.Tls11, config.AllowTLS11);
            SetProtocol(log, SecurityProtocolType.Tls12, config.AllowTLS12);
            SetProtocol(log, Tls13, config.AllowTLS13);

            log?.Info("Currently enabled security protocols: " + ToDisplayName(ServicePointManager.SecurityProtocol, ", "));
        }

        /// <summary>
        /// Returns false when the assignment was rejected. Null state returns true without touching
        /// the setting.
        /// </summary>
        private static bool SetProtocol(Logger log, SecurityProtocolType protocol, bool? state)
        {
            if (!state.HasValue)
            {
                return true;
            }

            try
            {
                if (state.Value)
                {
                    // The SecurityProtocol setter can throw when the runtime rejects the value.
                    // The catch below handles that, leaving the previous setting in place.
                    ServicePointManager.SecurityProtocol |= protocol;
                    log?.Debug($"Enabled {ToDisplayName(protocol)}");
                }
                else
                {
                    ServicePointManager.SecurityProtocol &= ~protocol;
                    log?.Debug($"Disabled {ToDisplayName(protocol)}");
                }
                return true;
            }
            catch (Exception ex)
            {
                LogFailure(log, protocol, state.Value, ex);

                return false;
            }
        }

        public static void LogFailure(ILogger log, SecurityProtocolType protocol, bool desiredState, Exception ex)
        {
            // Error covers failing to enable TLS 1.2 or 1.3 and failing to disable SSLv3, TLS 1.0
            // or TLS 1.1. Every other failure, such as failing to disable TLS 1.2, is a warning.
            var level = protocol switch
            {
                Tls13 when desiredState => LogLevel.Error,
                SecurityProtocolType.Tls12 when desiredState => LogLevel.Error,
                SecurityProtocolType.Ssl3 when !desiredState => LogLevel.Error,
                SecurityProtocolType.Tls when !desiredState => LogLevel.Error,
                SecurityProtocolType.Tls11 when !desiredState => LogLevel.Error,
                _ => LogLevel.Warn
            };

            log?.Log(level, $"Could not {(desiredState ? "enable" : "disable")} {ToDisplayName(protocol)}: {ex.GetMessages(10)}");
        }

        public static string ToDisplayName(this SecurityProtocolType protocol, string separator = " + ")
        {
            // XOR followed by AND with ~All keeps exactly the bits of protocol that lie outside
            // All. A value made only of named protocols therefore yields zero, and nothing extra
            // is listed.
            var unknown = (SecurityProtocolType)(((int)(protocol ^ All)) & ~(int)All);

            // Names are joined in a fixed order. For example, Tls12|Tls13 with the default
            // separator gives "TLS 1.2 + TLS 1.3", and a value with no bits set gives an empty
            // string.
            return string.Join(separator, new[]
                {
                    (protocol & SecurityProtocolType.Ssl3) != 0 ? "SSLv3" : null,
                    (protocol & SecurityProtocolType.Tls) != 0 ? "TLS 1.0" : null,
                    (protocol & SecurityProtocolType.Tls11) != 0 ? "TLS 1.1" : null,
                    (protocol & SecurityProtocolType.Tls12) != 0 ? "TLS 1.2" : null,
                    (protocol & Tls13) != 0 ? "TLS 1.3" : null,
                    unknown > 0 ? unknown.ToString() : null
                }
                .Where(x => x != null));
        }
    }
}

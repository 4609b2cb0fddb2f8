/*
 * Lets several independent certificate checks share the one process-wide ServicePointManager
 * validation hook. The lazily created Instance installs RunCallbacks as that hook on first access,
 * and code elsewhere registers async callbacks through AddCallback. For each TLS handshake,
 * RunCallbacks asks the registered callbacks in the order they were added, blocking on each for up
 * to five seconds. The first callback that returns true or false decides the outcome. A callback
 * that returns null, throws, or cannot handle the sender passes the decision on, and if no
 * callback decides, the certificate is accepted only when it has no policy errors.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <summary>
    /// Combines one ServicePointManager.ServerCertificateValidationCallback with multiple independent callbacks
    /// </summary>
    public class ServerCertificateValidationHelper
    {
        /// <summary>
        /// Returning null means this callback has no opinion, so the next registered callback is
        /// asked. True or false ends the search with that answer.
        /// </summary>
        public delegate Task<bool?> ObjectCallback(
            object sender,
            X509Certificate certificate,
            X509Chain chain,
            SslPolicyErrors errors);

        /// <summary>
        /// Only called when the sender is a WebRequest, with that request's RequestUri passed as
        /// the first argument.
        /// </summary>
        public delegate Task<bool?> UriCallback(
            Uri sender,
            X509Certificate certificate,
            X509Chain chain,
            SslPolicyErrors errors);

        /// <summary>
        /// Limit in milliseconds that RunCallbacks waits for each callback's task.
        /// </summary>
        private const int CallbackTimeout = 5 * 1000;

        // delegate must have the ObjectCallback or UriCallback signature
        private List<Delegate> Callbacks { get; } = new List<Delegate>();

        public ServerCertificateValidationHelper(ILogger logger)
        {
            Logger = logger;
        }

        /// <summary>
        /// The first read of Instance creates the helper and hooks ServicePointManager. If another
        /// callback is already assigned there, the InvalidOperationException surfaces from that
        /// first read.
        /// </summary>
        private static Lazy<ServerCertificateValidationHelper> _instance = new Lazy<ServerCertificateValidationHelper>(
            () =>
            {
                var helper = new ServerCertificateValidationHelper(LogManager.GetLogger("Security"));
                helper.HookGlobalServicePointManager();
                return helper;
            });

        public static ServerCertificateValidationHelper Instance => _instance.Value;

        private ILogger Logger { get; }

        /// <summary>
        /// Throws instead of overwriting, so a validator assigned elsewhere is never silently
        /// replaced.
        /// </summary>
        public void HookGlobalServicePointManager()
        {
            if (ServicePointManager.ServerCertificateValidationCallback != null)
            {
                throw new InvalidOperationException("ServicePointManager.ServerCertificateValidationCallback already assigned");
            }

            ServicePointManager.ServerCertificateValidationCallback = RunCallbacks;
        }

        /// <summary>
        /// Callbacks are asked in the order they were added. Adding the same delegate twice makes
        /// it run twice.
        /// </summary>
        public void AddCallback(ObjectCallback callback)
        {
            Callbacks.Add(callback);
        }

        public void AddCallback(UriCallback callback)
        {
            Callbacks.Add(callback);
        }

        /// <summary>
        /// Removes the first entry equal to the given delegate and returns false if there is none.
        /// </summary>
        public bool RemoveCallback(ObjectCallback callback)
        {
            return Callbacks.Remove(callback);
        }

        public bool RemoveCallback(UriCallback callback)
        {
            return Callbacks.Remove(callback);
        }

        /// <summary>
        /// Because RunCallbacks is synchronous, each async callback is waited on in turn, so one
        /// slow callback delays the whole handshake.
        /// </summary>
        public bool RunCallbacks(
            object sender,
            X509Certificate certificate,
            X509Chain chain,
            SslPolicyErrors sslPolicyErrors)
        {
            foreach (var callback in Callbacks)
            {
                try
                {
                    bool? result;

                    switch (callback)
                    {
                        case ObjectCallback objectCallback:
                            result = objectCallback(sender, certificate, chain, sslPolicyErrors).WaitSynchronously(CallbackTimeout);
                            break;
                        // A WebRequest sender is reduced to its RequestUri so UriCallbacks can
                        // match by address.
                        case UriCallback uriCallback when sender is WebRequest webRequest:
                            result = uriCallback(webRequest.RequestUri, certificate, chain, sslPolicyErrors).WaitSynchronously(CallbackTimeout);
                            break;
                        // For any other sender, UriCallbacks abstain with null instead of being
                        // called.
                        case UriCallback _:
                            result = null;
                            break;
                        default:
                            throw new InvalidOperationException($"Unknown callback type in {callback}");
                    }

                    // The lambda overload builds the message only when trace logging is enabled.
                    Logger?.Trace(() => $"SSL Validation: {certificate.Subject}; errors={sslPolicyErrors}; {callback}; result={result?.ToString() ?? "null"}");

                    if (result.HasValue)
                    {
                        return result.Value;
                    }
                }
                catch (Exception ex)
                {
                    // Any failure, including whatever WaitSynchronously raises, is logged as a
                    // warning and the loop moves on. A failing callback therefore neither accepts
                    // nor rejects the certificate.
                    Logger?.Warn($"SSL Validation: {certificate?.Subject}; Error invoking {callback.GetFullName()}: {ex.GetMessages(10)}");
                }
            }

            Logger?.Trace(() => $"ServerCertificateValidationCallback: {certificate.Subject}; errors={sslPolicyErrors}; result={sslPolicyErrors == SslPolicyErrors.None}");

            // Default when no callback decided: for example, a certificate with
            // RemoteCertificateNameMismatch is rejected, while one with SslPolicyErrors.None is
            // accepted.
            return sslPolicyErrors == SslPolicyErrors.None;
        }
    }
}

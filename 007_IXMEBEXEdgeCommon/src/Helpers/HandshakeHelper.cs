/*
 * Signs and verifies Handshake payloads as JWTs with HMAC-SHA384 through the jose-jwt library,
 * keyed by the UTF-8 bytes of a shared key string. Decode turns library failures into a small
 * exception hierarchy. HandshakeMalformedException covers missing or unreadable tokens, and
 * HandshakeValidationException covers signature failures and carries the unverified payload when
 * it can be read. The base HandshakeException covers everything else, so callers can catch the
 * base type for all three.
 */
using System;
using System.Text;
using IXMEBEX.Edge.Common.Models;
using Jose;
using JWT = Jose.JWT;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class HandshakeHelper
    {
        public const string ActivationKey = "ACTIVATION_KEY_PLACEHOLDER_000000";

        public static string Encode(Handshake handshake, string key)
        {
            // The length check counts characters of the key, not bytes.
            if (key?.Length < 32)
                throw new ArgumentException("Key too short", nameof(key));

            return JWT.Encode(handshake, Encoding.UTF8.GetBytes(key), JwsAlgorithm.HS384);
        }

        public static Handshake Decode(string? token, string? key)
        {
            if (string.IsNullOrWhiteSpace(key))
                throw new ArgumentException("Missing key", nameof(key));

            if (string.IsNullOrWhiteSpace(token))
                throw new HandshakeMalformedException("Handshake token missing", null);

            try
            {
                // A payload that deserializes to null is reported as malformed. The
                // HandshakeException catch must stay first so this exception passes out unchanged
                // instead of being rewrapped by the final catch-all.
                return JWT.Decode<Handshake>(token, key != null ? Encoding.UTF8.GetBytes(key) : null) ??
                       throw new HandshakeMalformedException("Payload is empty", null);
            }
            catch (HandshakeException)
            {
                // only get here if we're rethrowing
                throw;
            }
            catch (IntegrityException iex)
            {
                // The attached payload comes from reading the token without checking its
                // signature. It is unverified, and it is null when even that read fails.
                throw new HandshakeValidationException(
                    "Signature validation failed",
                    SafeDecodePayload(token),
                    iex);
            }
            catch (ArgumentException argex) when (argex.Message.Contains("Plaintext"))
            {
                // jose-jwt custom implementations throw this error when the requested algo does not correspond to the algo specified in the token
                throw new HandshakeMalformedException("Invalid algorithm in token", argex);
            }
            catch (Exception ex) when (ex.Message.Contains("Index was outside the bounds of the array"))
            {
                // bug in crypto implementation (jose-jwt 2.0.0.27685 and before)
                throw new HandshakeMalformedException("Unrecognized token format", ex);
            }
            catch (Exception ex) when (ex.Message.Contains("base64url"))
            {
                // The message-text filters are tried in order. The last catch wraps anything else
                // in the base type and appends the original message.
                throw new HandshakeMalformedException("Unrecognized token encoding", ex);
            }
            catch (Exception ex)
            {
                // we do not expect any other exception
                throw new HandshakeException($"Error reading token: {ex.Message}", ex);
            }
        }

        private static Handshake? SafeDecodePayload(string token)
        {
            try
            {
                // JWT.Payload reads the claims without checking the signature.
                return JWT.Payload<Handshake>(token);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Base of both handshake exceptions; Decode throws it directly only for errors that no
        /// earlier filter classifies.
        /// </summary>
        public class HandshakeException : Exception
        {
            public HandshakeException(string message, Exception innerException) : base(message, innerException)
            {
            }
        }

        public class HandshakeMalformedException : HandshakeException
        {
            public HandshakeMalformedException(string message, Exception innerException) : base(message, innerException)
            {
            }
        }

        public class HandshakeValidationException : HandshakeException
        {
            public HandshakeValidationException(string message, Handshake payload, Exception innerException) : base(
                message,
                innerException)
            {
                Payload = payload;
            }

            /// <summary>
            /// Unverified content of the rejected token; it may be null.
            /// </summary>
            public Handshake Payload { get; }
        }
    }
}

/*
 * Computes SHA-256 digests of strings, streams or byte sequences and formats them as right-padded
 * base-36 or lowercase hex. Each call makes a new hasher through a factory that is chosen on the
 * first call and cached in a static field. Later calls go straight to whichever SHA-256
 * implementation first worked.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using IXMEBEX.Edge.Common.Helpers;

namespace IXMEBEX.Edge.Common
{
    public static class HashExtensions
    {
        public enum OutputFormat
        {
            Base36Padded,
            HexLowercase
        }

        /// <summary>
        /// Null until the first successful creation; after that it holds the factory of the
        /// implementation that worked.
        /// </summary>
        private static Func<SHA256>? _getSha256GeneratorCache;

        private static SHA256 GetFipsCompliantSha256Generator()
        {
            if (_getSha256GeneratorCache != null)
                return _getSha256GeneratorCache.Invoke();

            // Tries SHA256.Create, then SHA256Cng, then SHA256CryptoServiceProvider. If the last
            // one fails, its exception reaches the caller.
            try
            {
                var sha = SHA256.Create();
                _getSha256GeneratorCache = () => SHA256.Create();
                return sha;
            }
            catch
            {
                // ignored
            }

            try // should it fail
            {
                var sha = new SHA256Cng();
                _getSha256GeneratorCache = () => new SHA256Cng();
                return sha;
            }
            catch
            {
                // ignored
            }

            var sha2 = new SHA256CryptoServiceProvider();
            _getSha256GeneratorCache = () => new SHA256CryptoServiceProvider();
            return sha2;
        }

        public static string ToSHA256(
            this string value,
            OutputFormat outputFormat = OutputFormat.Base36Padded)
        {
            using (var hasher = GetFipsCompliantSha256Generator())
            {
                using (var stream = new MemoryStream())
                {
                    // StreamWriter(Stream) writes UTF-8 without a byte-order mark, so the digest
                    // covers exactly the string's UTF-8 bytes. The Flush and the reset of Position
                    // are needed, or ComputeHash would read nothing.
                    using (var writer = new StreamWriter(stream))
                    {
                        writer.Write(value);
                        writer.Flush();
                        stream.Position = 0;

                        return FormatHash(hasher.ComputeHash(stream), outputFormat);
                    }
                }
            }
        }

        public static string ToSHA256(this Stream value, OutputFormat outputFormat = OutputFormat.Base36Padded)
        {
            // Hashes from the stream's current position to its end without rewinding it.
            using (var hasher = GetFipsCompliantSha256Generator())
                return FormatHash(hasher.ComputeHash(value).ToArray(), outputFormat);
        }


        public static string ToSHA256(
            this IEnumerable<byte> value,
            OutputFormat outputFormat = OutputFormat.Base36Padded)
        {
            using (var hasher = GetFipsCompliantSha256Generator())
                return FormatHash(hasher.ComputeHash((value ?? Enumerable.Empty<byte>()).ToArray()), outputFormat);
        }

        private static string FormatHash(byte[] hash, OutputFormat outputFormat)
        {
            switch (outputFormat)
            {
                case OutputFormat.Base36Padded:
                    // PadRight only lengthens, so shorter base-36 strings get trailing 'X' up to
                    // 50 characters and longer ones pass through unchanged.
                    return hash.ToBase36String().PadRight(50, 'X');
                case OutputFormat.HexLowercase:
#pragma warning disable CA1308 // Normalize strings to uppercase - intentionally lowercase for hex format
                    // ToHexString gives uppercase pairs, which are lowered here; the 32 digest
                    // bytes give 64 characters.
                    return hash.ToHexString().ToLowerInvariant();
#pragma warning restore CA1308
                default:
                    // Reached only by values outside the two declared members, such as a cast
                    // integer.
                    throw new NotImplementedException(string.Format("{0} format not supported", outputFormat));
            }
        }
    }
}

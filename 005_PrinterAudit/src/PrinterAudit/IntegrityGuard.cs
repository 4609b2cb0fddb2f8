/*
 * Checks whether the running program's entry assembly file name, lowercased and salted, hashes
 * with SHA-256 to one of four accepted lowercase hex digests. The check runs lazily on the first
 * ThrowIfInvalid call, and its outcome is cached: null when accepted, otherwise an exception that
 * every later call rethrows.
 */
namespace PrinterAudit {
    public static class IntegrityGuard {
        internal static readonly string ExpectedSalt = EncodedStrings.DecodeString(957);
        /// <summary>
        /// Lazy computes the hash at most once per process.
        /// </summary>
        private static readonly System.Lazy<System.InvalidOperationException> failure = new System.Lazy<System.InvalidOperationException>(EntryAssemblyProvider.Instance.CreateFailure);

        public static void ThrowIfInvalid() {
            if (failure.Value != null)
                throw failure.Value;
        }

        internal static System.InvalidOperationException BuildFailure(System.Reflection.Assembly assembly) {
            var fileName = System.IO.Path.GetFileName(assembly.GetName().CodeBase);
            // Lowercasing first makes "App.EXE" and "app.exe" produce the same digest.
            var hash = IXMEBEX.Edge.Common.HashExtensions.ToSHA256(fileName.ToLowerInvariant() + ExpectedSalt, IXMEBEX.Edge.Common.HashExtensions.OutputFormat.HexLowercase);
            // A mismatching exception message embeds both the file name and the computed hash.
            return hash == EncodedStrings.DecodeString(472) || hash == EncodedStrings.DecodeString(573) || hash == EncodedStrings.DecodeString(674) || hash == EncodedStrings.DecodeString(775) ?
                    null :
                    new System.InvalidOperationException(EncodedStrings.DecodeString(876) + fileName + EncodedStrings.DecodeString(949) + hash + EncodedStrings.DecodeString(954));
        }

        [System.Serializable]
        private sealed class EntryAssemblyProvider {
            public static readonly EntryAssemblyProvider Instance = new EntryAssemblyProvider();

            public EntryAssemblyProvider() {
            }

            internal System.InvalidOperationException CreateFailure() {
                return BuildFailure(System.Reflection.Assembly.GetEntryAssembly());
            }
        }
    }
}

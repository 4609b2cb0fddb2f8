// Stand-in for Lextm.SharpSnmpLib (NuGet does not serve it): the SNMPv3 User-based Security Model, written from
// RFC 3414 (password to key, key localisation, HMAC-MD5-96 / HMAC-SHA-96, DES-CBC privacy) and RFC 3826 (AES-128-CFB
// privacy); System.Security.Cryptography does the arithmetic. Messaging.cs encodes and parses the v3 messages.
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;

namespace Lextm.SharpSnmpLib.Security
{
    public interface IAuthenticationProvider
    {
        /// <summary>Protocol name, e.g. "MD5", or "none".</summary>
        string Name { get; }
    }

    public interface IPrivacyProvider
    {
        IAuthenticationProvider AuthenticationProvider { get; }
    }

    /// <summary>noAuth.</summary>
    public sealed class DefaultAuthenticationProvider : IAuthenticationProvider
    {
        public static readonly DefaultAuthenticationProvider Instance = new DefaultAuthenticationProvider();
        private DefaultAuthenticationProvider() { }
        public string Name => "none";
    }

    /// <summary>A hash-based authentication protocol: the user's key and the 12-octet message digest (RFC 3414 6 and 7).</summary>
    public abstract class PassphraseAuthenticationProvider : IAuthenticationProvider
    {
        internal const int DigestLength = 12;
        private readonly Lazy<byte[]> _key;
        private readonly ConcurrentDictionary<string, byte[]> _localized = new ConcurrentDictionary<string, byte[]>();

        internal PassphraseAuthenticationProvider(OctetString phrase)
        {
            Phrase = phrase ?? throw new ArgumentNullException(nameof(phrase));
            _key = new Lazy<byte[]>(() => PasswordToKey(Phrase));
        }

        internal OctetString Phrase { get; }
        public abstract string Name { get; }
        internal abstract HashAlgorithm CreateHash();
        internal abstract HMAC CreateHmac(byte[] key);

        /// <summary>RFC 3414 A.2: the hash of the password repeated to 1 MiB.</summary>
        internal byte[] PasswordToKey(OctetString password)
        {
            var raw = password.GetRaw();
            if (raw.Length == 0) throw new ArgumentException("A USM password may not be empty", nameof(password));
            var block = new byte[64];
            using (var hash = CreateHash())
            {
                for (int count = 0; count < 1048576; count += block.Length)
                {
                    for (int i = 0; i < block.Length; i++) block[i] = raw[(count + i) % raw.Length];
                    hash.TransformBlock(block, 0, block.Length, null, 0);
                }
                hash.TransformFinalBlock(block, 0, 0);
                return hash.Hash;
            }
        }

        /// <summary>RFC 3414 A.2: Kul = H(Ku | engine id | Ku).</summary>
        internal byte[] Localize(byte[] key, byte[] engineId)
        {
            using (var hash = CreateHash())
                return hash.ComputeHash(key.Concat(engineId).Concat(key).ToArray());
        }

        internal byte[] LocalizedKey(byte[] engineId) => _localized.GetOrAdd(Ber.Hex(engineId), _ => Localize(_key.Value, engineId));

        /// <summary>The first 12 octets of the HMAC of the whole message (its digest field zeroed), keyed by the localized key.</summary>
        internal byte[] Digest(byte[] engineId, byte[] message)
        {
            using (var hmac = CreateHmac(LocalizedKey(engineId)))
                return hmac.ComputeHash(message).Take(DigestLength).ToArray();
        }
    }

    public sealed class MD5AuthenticationProvider : PassphraseAuthenticationProvider
    {
        public MD5AuthenticationProvider(OctetString phrase) : base(phrase) { }
        public override string Name => "MD5";
        internal override HashAlgorithm CreateHash() => MD5.Create();
        internal override HMAC CreateHmac(byte[] key) => new HMACMD5(key);
    }

    public sealed class SHA1AuthenticationProvider : PassphraseAuthenticationProvider
    {
        public SHA1AuthenticationProvider(OctetString phrase) : base(phrase) { }
        public override string Name => "SHA1";
        internal override HashAlgorithm CreateHash() => SHA1.Create();
        internal override HMAC CreateHmac(byte[] key) => new HMACSHA1(key);
    }

    /// <summary>noPriv (with or without authentication).</summary>
    public sealed class DefaultPrivacyProvider : IPrivacyProvider
    {
        public DefaultPrivacyProvider(IAuthenticationProvider auth) { AuthenticationProvider = auth ?? throw new ArgumentNullException(nameof(auth)); }
        public IAuthenticationProvider AuthenticationProvider { get; }
    }

    /// <summary>A privacy protocol: its key is the privacy password localized with the authentication protocol's hash.</summary>
    public abstract class PassphrasePrivacyProvider : IPrivacyProvider
    {
        private static long _salt = new Random().Next();
        private readonly Lazy<byte[]> _key;
        private readonly ConcurrentDictionary<string, byte[]> _localized = new ConcurrentDictionary<string, byte[]>();

        internal PassphrasePrivacyProvider(OctetString phrase, IAuthenticationProvider auth)
        {
            Phrase = phrase ?? throw new ArgumentNullException(nameof(phrase));
            AuthenticationProvider = auth ?? throw new ArgumentNullException(nameof(auth));
            _key = new Lazy<byte[]>(() => Auth.PasswordToKey(Phrase));
        }

        internal OctetString Phrase { get; }
        public IAuthenticationProvider AuthenticationProvider { get; }

        private PassphraseAuthenticationProvider Auth => AuthenticationProvider as PassphraseAuthenticationProvider
            ?? throw new InvalidOperationException("USM privacy needs an authentication protocol (RFC 3414 3.1.1)");

        protected byte[] LocalizedKey(byte[] engineId) => _localized.GetOrAdd(Ber.Hex(engineId), _ => Auth.Localize(_key.Value, engineId));

        /// <summary>A salt never used before by this process, 8 octets (big-endian).</summary>
        protected static byte[] NextSalt() => Ber.BigEndian((ulong)Interlocked.Increment(ref _salt), 8);

        /// <summary>Encrypts a scoped PDU; <paramref name="privacyParameters"/> is the salt that goes into the message.</summary>
        internal abstract byte[] Encrypt(byte[] scopedPdu, byte[] engineId, int engineBoots, int engineTime, out byte[] privacyParameters);
        internal abstract byte[] Decrypt(byte[] encrypted, byte[] engineId, int engineBoots, int engineTime, byte[] privacyParameters);

        protected static byte[] Xor(byte[] a, byte[] b) => a.Select((x, i) => (byte)(x ^ b[i])).ToArray();
    }

    /// <summary>CBC-DES (RFC 3414 8): key = localized key octets 0-7, IV = octets 8-15 XOR salt (engine boots, counter).</summary>
    public sealed class DESPrivacyProvider : PassphrasePrivacyProvider
    {
        public DESPrivacyProvider(OctetString phrase, IAuthenticationProvider auth) : base(phrase, auth) { }

        internal override byte[] Encrypt(byte[] scopedPdu, byte[] engineId, int engineBoots, int engineTime, out byte[] privacyParameters)
        {
            privacyParameters = Ber.BigEndian((uint)engineBoots, 4).Concat(NextSalt().Skip(4)).ToArray();
            var padded = new byte[(scopedPdu.Length + 7) / 8 * 8];
            Buffer.BlockCopy(scopedPdu, 0, padded, 0, scopedPdu.Length);
            return Transform(padded, engineId, privacyParameters, true);
        }

        internal override byte[] Decrypt(byte[] encrypted, byte[] engineId, int engineBoots, int engineTime, byte[] privacyParameters)
        {
            if (privacyParameters.Length != 8 || encrypted.Length % 8 != 0)
                throw new CryptographicException("DES: the salt must be 8 octets and the data a whole number of blocks");
            return Transform(encrypted, engineId, privacyParameters, false);
        }

        private byte[] Transform(byte[] data, byte[] engineId, byte[] salt, bool encrypt)
        {
            var key = LocalizedKey(engineId);
            using (var des = DES.Create())
            {
                des.Mode = CipherMode.CBC;
                des.Padding = PaddingMode.None;
                des.Key = key.Take(8).ToArray();
                des.IV = Xor(key.Skip(8).Take(8).ToArray(), salt);
                using (var transform = encrypt ? des.CreateEncryptor() : des.CreateDecryptor())
                    return transform.TransformFinalBlock(data, 0, data.Length);
            }
        }
    }

    /// <summary>AES-128 in 128-bit CFB mode (RFC 3826): key = localized key octets 0-15, IV = engine boots, engine time, salt.</summary>
    public sealed class AESPrivacyProvider : PassphrasePrivacyProvider
    {
        public AESPrivacyProvider(OctetString phrase, IAuthenticationProvider auth) : base(phrase, auth) { }

        internal override byte[] Encrypt(byte[] scopedPdu, byte[] engineId, int engineBoots, int engineTime, out byte[] privacyParameters)
        {
            privacyParameters = NextSalt();
            return Transform(scopedPdu, engineId, engineBoots, engineTime, privacyParameters, true);
        }

        internal override byte[] Decrypt(byte[] encrypted, byte[] engineId, int engineBoots, int engineTime, byte[] privacyParameters)
        {
            if (privacyParameters.Length != 8) throw new CryptographicException("AES: the salt must be 8 octets");
            return Transform(encrypted, engineId, engineBoots, engineTime, privacyParameters, false);
        }

        /// <summary>CFB-128 from the block cipher: each block is XORed with the encryption of the previous cipher block (the IV first).</summary>
        private byte[] Transform(byte[] data, byte[] engineId, int engineBoots, int engineTime, byte[] salt, bool encrypt)
        {
            var result = new byte[data.Length];
            using (var aes = Aes.Create())
            {
                aes.Mode = CipherMode.ECB;
                aes.Padding = PaddingMode.None;
                aes.Key = LocalizedKey(engineId).Take(16).ToArray();
                using (var cipher = aes.CreateEncryptor())
                {
                    var feedback = Ber.BigEndian((uint)engineBoots, 4).Concat(Ber.BigEndian((uint)engineTime, 4)).Concat(salt).ToArray();
                    var stream = new byte[16];
                    for (int offset = 0; offset < data.Length; offset += 16)
                    {
                        cipher.TransformBlock(feedback, 0, 16, stream, 0);
                        int count = Math.Min(16, data.Length - offset);
                        for (int i = 0; i < count; i++) result[offset + i] = (byte)(data[offset + i] ^ stream[i]);
                        Buffer.BlockCopy(encrypt ? result : data, offset, feedback, 0, count);
                    }
                }
            }
            return result;
        }
    }

    /// <summary>The v3 users known to the manager, by user name.</summary>
    public sealed class UserRegistry
    {
        private readonly ConcurrentDictionary<OctetString, IPrivacyProvider> _users = new ConcurrentDictionary<OctetString, IPrivacyProvider>();

        public UserRegistry Add(OctetString userName, IPrivacyProvider privacy)
        {
            _users[userName ?? throw new ArgumentNullException(nameof(userName))] = privacy ?? throw new ArgumentNullException(nameof(privacy));
            return this;
        }

        /// <summary>The user's security, or null for a user not registered.</summary>
        internal IPrivacyProvider Find(OctetString userName) => _users.TryGetValue(userName, out var privacy) ? privacy : null;

        public override string ToString() =>
            $"{_users.Count} user(s)" + string.Concat(_users.Select(u => $"; {u.Key}: {u.Value.GetType().Name}/{u.Value.AuthenticationProvider.Name}"));
    }
}

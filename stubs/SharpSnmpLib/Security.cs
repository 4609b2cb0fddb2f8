// Stand-in for Lextm.SharpSnmpLib (NuGet does not serve it): the SNMPv3 (USM) security types, present so
// that the project's v3 code compiles. They only hold the user's settings: there is no key localisation,
// digest or encryption here, and a v3 message throws NotSupportedException when it is encoded or parsed
// (see Messaging.cs). Only v1 and v2c are carried for real by this stand-in.
using System;
using System.Collections.Concurrent;
using System.Linq;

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

    public abstract class PassphraseAuthenticationProvider : IAuthenticationProvider
    {
        internal PassphraseAuthenticationProvider(OctetString phrase) { Phrase = phrase ?? throw new ArgumentNullException(nameof(phrase)); }
        internal OctetString Phrase { get; }
        public abstract string Name { get; }
    }

    public sealed class MD5AuthenticationProvider : PassphraseAuthenticationProvider
    {
        public MD5AuthenticationProvider(OctetString phrase) : base(phrase) { }
        public override string Name => "MD5";
    }

    public sealed class SHA1AuthenticationProvider : PassphraseAuthenticationProvider
    {
        public SHA1AuthenticationProvider(OctetString phrase) : base(phrase) { }
        public override string Name => "SHA1";
    }

    /// <summary>noPriv (with or without authentication).</summary>
    public sealed class DefaultPrivacyProvider : IPrivacyProvider
    {
        public DefaultPrivacyProvider(IAuthenticationProvider auth) { AuthenticationProvider = auth ?? throw new ArgumentNullException(nameof(auth)); }
        public IAuthenticationProvider AuthenticationProvider { get; }
    }

    public abstract class PassphrasePrivacyProvider : IPrivacyProvider
    {
        internal PassphrasePrivacyProvider(OctetString phrase, IAuthenticationProvider auth)
        {
            Phrase = phrase ?? throw new ArgumentNullException(nameof(phrase));
            AuthenticationProvider = auth ?? throw new ArgumentNullException(nameof(auth));
        }
        internal OctetString Phrase { get; }
        public IAuthenticationProvider AuthenticationProvider { get; }
    }

    public sealed class DESPrivacyProvider : PassphrasePrivacyProvider
    {
        public DESPrivacyProvider(OctetString phrase, IAuthenticationProvider auth) : base(phrase, auth) { }
    }

    public sealed class AESPrivacyProvider : PassphrasePrivacyProvider
    {
        public AESPrivacyProvider(OctetString phrase, IAuthenticationProvider auth) : base(phrase, auth) { }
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

        public override string ToString() =>
            $"{_users.Count} user(s)" + string.Concat(_users.Select(u => $"; {u.Key}: {u.Value.GetType().Name}/{u.Value.AuthenticationProvider.Name}"));
    }
}

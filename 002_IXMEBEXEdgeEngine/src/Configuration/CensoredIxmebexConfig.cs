/*
 * Wraps the effective configuration merged from the given configs and overrides the secret
 * properties so that reading them returns masked values.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Configuration;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public class CensoredIxmebexConfig : EffectiveIxmebexConfig
    {
        public CensoredIxmebexConfig(params IIxmebexConfig[] configs)
            : base(configs)
        { }

        public override string SharedKey => base.SharedKey.PartlyCensor('*');
        /// <summary>
        /// Any set password becomes exactly ten asterisks, which hides its length; a blank or
        /// whitespace password becomes an empty string.
        /// </summary>
        public override string ProxyUserPassword =>
            !string.IsNullOrWhiteSpace(base.ProxyUserPassword) ? "**********" : "";
        public override string JamcApiKey => base.JamcApiKey.PartlyCensor('*');
        public override string Seed => base.Seed.PartlyCensor('*');
    }
}

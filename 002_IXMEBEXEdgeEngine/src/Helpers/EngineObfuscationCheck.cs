using IXMEBEX.Edge.Common;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <summary>The engine assembly is obfuscated when this class no longer carries its source name.</summary>
    public class EngineObfuscationCheck : ObfuscationCheck
    {
        public override string FriendlyName => typeof(EngineObfuscationCheck).Assembly.GetName().Name;

        protected override bool IsObfuscated()
        {
            return typeof(EngineObfuscationCheck).Name != nameof(EngineObfuscationCheck);
        }
    }
}

/*
 * Names the platforms used for auto-update as fixed string values; callers read Value or ToString
 * to get the platform text.
 */
namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public class AutoUpdatePlatformName
    {
        private AutoUpdatePlatformName(string value)
        {
            Value = value;
        }
        /// <summary>
        /// Each access builds a new instance, and Equals is not overridden, so compare the Value
        /// strings rather than the objects.
        /// </summary>
        public static AutoUpdatePlatformName Windows => new AutoUpdatePlatformName("Windows");
        public static AutoUpdatePlatformName Linux_armv7l => new AutoUpdatePlatformName("Linux-armv7l");
        public static AutoUpdatePlatformName Linux_x86_64 => new AutoUpdatePlatformName("Linux-x86_64");
        public static AutoUpdatePlatformName MacOSX_x86_64 => new AutoUpdatePlatformName("MacOSX-x86_64");
        public string Value { get; }
        public override string ToString()
        {
            return Value;
        }
    }
}

/*
 * Supplies built-in fallbacks as one shared instance; RemoteEnabled defaults to false, so through
 * the interface it is never null.
 */
namespace IXMEBEX.Edge.TrayIcon.Configuration
{
    public class TrayIconDefaultConfig : ITrayIconConfig
    {
        public static TrayIconDefaultConfig Default { get; } = new TrayIconDefaultConfig();

        public static bool RemoteEnabled { get; } = default;

        private TrayIconDefaultConfig()
        {
        }

        #region ITrayIconConfig

        bool? ITrayIconConfig.RemoteEnabled => RemoteEnabled;

        #endregion
    }
}

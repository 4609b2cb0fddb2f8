/*
 * Defines the tray setting contract, where a null RemoteEnabled means this source leaves it unset.
 */
namespace IXMEBEX.Edge.TrayIcon.Configuration
{
    public interface ITrayIconConfig
    {
        bool? RemoteEnabled { get; }
    }
}

/*
 * The tray program's resources: a blank icon (Resources/BlankIcon.ico, embedded by the project file).
 */
using System.Drawing;

namespace IXMEBEX.Edge.TrayIcon.Properties
{
    internal static class Resources
    {
        internal static Icon BlankIcon
            => new Icon(typeof(Resources).Assembly.GetManifestResourceStream("IXMEBEX.Edge.TrayIcon.Resources.BlankIcon.ico"));
    }
}

/*
 * Menu entry for one engine reached over HTTP: a submenu with status, configure, PIN and logs
 * items, kept current from the engine's web status. The constructor only creates the EdgeWebClient
 * and a lazy Initialize that builds and wires the items through PulseTray.UiInvoke; CreateRemote
 * forces it at once, while subclasses may defer it. RefreshStatusInternal fetches the status,
 * fills an InstanceStatus and pushes it onto the items, whose Tags then carry the URL and PIN used
 * by the click handlers. Links open only for absolute http or https URLs.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.TrayIcon.WebClient;
using System;
using System.Threading.Tasks;
using System.Windows.Forms;
using Hjson;
using NLog;

namespace IXMEBEX.Edge.TrayIcon
{
    using static IXMEBEX.Edge.Common.StringExtensions;

    public class PulseInstanceUI : ToolStripMenuItem
    {
        /// <summary>
        /// Lazy, so PopulateItems and WireEvents run once, however many refreshes read the value.
        /// </summary>
        protected Lazy<bool> Initialize;

        protected ToolStripMenuItem OverallStatus { get; } =
            new ToolStripMenuItem("Status unknown")
            {
                ToolTipText = @"Open status page in browser"
            };

        protected ToolStripMenuItem RemoteConfiguration { get; } =
            new ToolStripMenuItem("&Configure IXMEBEX")
            {
                Visible = false,
                ToolTipText = @"Open configuration page on connected server"
            };

        protected ToolStripMenuItem ActivationPin { get; } =
            new ToolStripMenuItem("PIN: unknown")
            {
                Visible = false,
                ToolTipText = "Copy to clipboard"
            };

        protected ToolStripMenuItem ViewLogs { get; } =
            new ToolStripMenuItem("&View logs")
            {
                ToolTipText = "Open PRIVILIX IXMEBEX Logs in browser"
            };

        protected PulseInstanceUI(
            PulseTrayIcon pulseTray, Uri pulseUri, string hostname)
            : base(string.IsNullOrWhiteSpace(hostname)
                ? pulseUri.Host
                : $"{hostname} ({pulseUri.Host})")
        {
            PulseTray = pulseTray;

            WebClient = new EdgeWebClient(pulseUri);
            // These virtual calls run on first evaluation rather than in this constructor, so a
            // subclass constructor has already set its own fields by then.
            Initialize = new Lazy<bool>(() =>
            {
                PopulateItems();
                WireEvents();
                return true;
            });
        }

        public static PulseInstanceUI CreateRemote(PulseTrayIcon pulseTray, Uri pulseUri, string hostname)
        {
            var r = new PulseInstanceUI(pulseTray, pulseUri, hostname);
            // The discard forces initialization before the instance is returned.
            var _ = r.Initialize.Value;
            return r;
        }

        protected virtual void PopulateItems()
        {
            PulseTray.UiInvoke(() =>
            {
                DropDownItems.Add(OverallStatus);
                DropDownItems.Add(RemoteConfiguration);
                DropDownItems.Add(ActivationPin);
                DropDownItems.Add(ViewLogs);
            });
        }

        protected virtual void WireEvents()
        {
            PulseTray.UiInvoke(() =>
            {
                OverallStatus.Click += (sender, args) => ShellExec(WebClient.Uri.ToString());
                // The Tag holds the Uri set by refresh, and the item stays hidden until one is
                // set.
                RemoteConfiguration.Click += (sender, args) => ShellExec(RemoteConfiguration.Tag.ToString());
                ActivationPin.Click += (sender, args) =>
                {
                    // The Tag holds the bare PIN while the text has a prefix; nothing is copied
                    // until a refresh has stored a PIN.
                    if (ActivationPin.Tag is string pin)
                        Clipboard.SetText(pin);
                };
                ViewLogs.Click += ViewLogsClick;
            });
        }

        protected virtual void ViewLogsClick(object sender, EventArgs args)
        {
            ShellExec(WebClient.Uri?.ToString() + "logs");
        }

        protected virtual void ShellExec(string filename)
        {
            if (IsValidUrl(filename))
            {
                using var p = new System.Diagnostics.Process();
                p.StartInfo.UseShellExecute = true;
                p.StartInfo.FileName = filename;
                if (Environment.OSVersion.Platform == PlatformID.Unix) // Mono's shell execute fails for a URL: xdg-open opens it
                    p.StartInfo = new System.Diagnostics.ProcessStartInfo("xdg-open", $"\"{filename}\"") { UseShellExecute = false };
                p.Start();
            }
            else
            {
                // Anything that is not an absolute http or https URL, including file paths, is
                // rejected here.
                throw new Exception("Will not execute invalid URL.");
            }
        }

        public static bool IsValidUrl(string url)
        {
            return Uri.TryCreate(url, UriKind.Absolute, out Uri uriResult) &&
            (uriResult.Scheme == Uri.UriSchemeHttp || uriResult.Scheme == Uri.UriSchemeHttps);
        }

        protected PulseTrayIcon PulseTray { get; }

        public DateTimeOffset? LastSeen { get; protected set; }
        public DateTimeOffset? LastUpdateStarted { get; protected set; }

        /// <summary>
        /// Starts from a fresh status, so the link and logs flags keep their default of enabled.
        /// </summary>
        public virtual Task<InstanceStatus> RefreshStatus()
            => RefreshStatusInternal(new InstanceStatus());

        protected virtual async Task<InstanceStatus> RefreshStatusInternal(InstanceStatus status)
        {
            if (status == null) throw new ArgumentNullException(nameof(status));
            if (Initialize.Value)
            {
                // Stamped before the request, whatever its outcome.
                LastUpdateStarted = DateTimeOffset.Now;
                try
                {
                    var webStatus = await WebClient.GetStatus().ConfigureAwait(false);
                    if (webStatus is null)
                        status.OverallStatus = "Error getting status: Invalid response";
                    else
                    {
                        var apiVersion = webStatus.Version.ExtractVersionNumber();

                        // Prefers the connection text, then the activation text, then "unknown".
                        status.OverallStatus =
                            webStatus.GlobalStatus?.Connection ??
                            webStatus.GlobalStatus?.Activation ??
                            "unknown";

                        LastSeen = DateTimeOffset.Now;

                        if (apiVersion != null && ((apiVersion > new Version(1, 3, 2)) || (apiVersion.Revision == 0)))
                            status.ServerConfigUrl = webStatus.GlobalStatus?.ServerConfigUrl;
                        else if
                        (
                            webStatus.GlobalStatus.Activation == "Activated" &&
                            webStatus.GlobalStatus.Connection.Contains("Connected") &&
                            webStatus.GlobalStatus.ServerUrl != null
                        )
                        {
                            status.ServerConfigUrl =
                                webStatus.GlobalStatus?.ServerUrl?.Base?.AppendPfeConfigUrl(webStatus.EdgeId);
                        }

                        // The PIN is only set while not activated, so an activated engine leaves
                        // it null and the item hides.
                        if (webStatus.GlobalStatus.Activation != "Activated")
                            status.ActivationPin = webStatus.Pin;
                    }
                }
                catch (TaskCanceledException)
                {
                    // A cancelled request is reported as a timeout.
                    status.OverallStatus = @"Error getting status: Timeout";
                }
                catch (Exception e)
                {
                    var message = e.GetBaseException().Message;
                    status.OverallStatus = $@"Error getting status: {message}";
                    // Clearing the PIN makes a failed call hide the PIN item.
                    status.ActivationPin = null;
                }
                
                PulseTray.UiInvoke(() =>
                {
                    OverallStatus.Text = status.OverallStatus;
                    // The link flag comes from the caller's status object, so the local subclass
                    // can keep a running service's link enabled.
                    OverallStatus.Enabled = status.OverallStatusLinkEnabled;

                    if (status.ServerConfigUrl != null)
                    {
                        RemoteConfiguration.Tag = status.ServerConfigUrl;
                        RemoteConfiguration.Visible = true;
                    }
                    else
                    {
                        RemoteConfiguration.Visible = false;
                    }

                    // A blank PIN hides the item but keeps the old Tag; a new PIN updates both the
                    // text and the Tag that the copy handler reads.
                    if (string.IsNullOrWhiteSpace(status.ActivationPin))
                        ActivationPin.Visible = false;
                    else
                    {
                        ActivationPin.Text = $"Activation PIN: {status.ActivationPin}";
                        ActivationPin.Tag = status.ActivationPin;
                        ActivationPin.Visible = true;
                    }
                });

                return status;
            }

            // Reached only when Initialize produced false.
            throw new InvalidOperationException($"Initalize() for {PulseUri} failed");
        }

        protected EdgeWebClient WebClient { get; }

        public Uri PulseUri => WebClient.Uri;
    }
}

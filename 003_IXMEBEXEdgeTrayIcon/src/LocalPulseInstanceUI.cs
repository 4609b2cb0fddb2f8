/*
 * Shows the local service in the tray menu. Instead of using a submenu, it hides its own entry and
 * inserts a header, the shared items and Start/Stop buttons directly into the parent context menu.
 * Each refresh first asks WMI for the service state. Only when the service is running, or WMI is
 * unavailable, does it go on to the base web status query against the fixed local port. Start and
 * stop go through LocalServiceControl; on access denied, a non-admin tray asks PulseTray for an
 * elevated relaunch carrying the same command strings that HandleRelaunchCommand accepts.
 */
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using IXMEBEX.Edge.TrayIcon.LocalServices;
using NLog;
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using System.IO;

namespace IXMEBEX.Edge.TrayIcon
{
    using static IXMEBEX.Edge.Common.StringExtensions;

    public class LocalPulseInstanceUI : PulseInstanceUI
    {
        private static Logger Logger { get; } = LogManager.GetLogger("TrayIcon");
        /// <summary>
        /// Static, so it is shared by every instance; here it is used only to look up the preferred
        /// log paths for LogsFolder.
        /// </summary>
        private static readonly IHostPlatform host = new WindowsHostPlatform(Logger);

        /// <summary>
        /// Starts disabled; each refresh sets Visible and Enabled from the service's AcceptStart
        /// flag.
        /// </summary>
        private readonly ToolStripMenuItem StartButton = new ToolStripMenuItem("&Start")
        {
            Enabled = false,
            ToolTipText = "Start PRIVILIX IXMEBEX Service"
        };

        private readonly ToolStripMenuItem StopButton = new ToolStripMenuItem("Sto&p")
        {
            Enabled = false,
            ToolTipText = "Stop PRIVILIX IXMEBEX Service"
        };

        protected LocalPulseInstanceUI(PulseTrayIcon pulseTray, string serviceName)
            : base(pulseTray, new Uri("http://localhost:31816"), "localhost")
        {
            ServiceName = serviceName;

            LocalServiceStatus = new WmiServiceQuery(serviceName);
            LocalServiceControl = new LocalServiceControl(serviceName);

            // Overrides the base tooltip because here View logs opens a local folder instead of a
            // web page.
            ViewLogs.ToolTipText = "Open PRIVILIX IXMEBEX Logs folder";
        }

        /// <summary>
        /// Unlike CreateRemote, this does not force Initialize; the menu is built on the first
        /// RefreshStatus call.
        /// </summary>
        public static LocalPulseInstanceUI CreateLocal(PulseTrayIcon pulseTray, string serviceName)
            => new LocalPulseInstanceUI(pulseTray, serviceName);

        public string ServiceName { get; }
        protected WmiServiceQuery LocalServiceStatus { get; set; }
        protected LocalServiceControl LocalServiceControl { get; set; }

        /// <summary>
        /// Every Insert uses the same index, so each new item pushes the earlier ones down. The
        /// final order is therefore the reverse of the calls: header, status, configure, PIN, logs,
        /// Start, Stop, placed just after this hidden entry.
        /// </summary>
        protected override void PopulateItems()
        {
            PulseTray.UiInvoke(() =>
            {
                // The entry itself is hidden because its items are placed flat in the parent menu,
                // not in DropDownItems.
                Visible = false;
                var index = PulseTray.TrayIcon.ContextMenuStrip.Items.IndexOf(this) + 1;
                PulseTray.TrayIcon.ContextMenuStrip.Items.Insert(index, StopButton);
                PulseTray.TrayIcon.ContextMenuStrip.Items.Insert(index, StartButton);
                PulseTray.TrayIcon.ContextMenuStrip.Items.Insert(index, ViewLogs);
                PulseTray.TrayIcon.ContextMenuStrip.Items.Insert(index, ActivationPin);
                PulseTray.TrayIcon.ContextMenuStrip.Items.Insert(index, RemoteConfiguration);
                PulseTray.TrayIcon.ContextMenuStrip.Items.Insert(index, OverallStatus);
                PulseTray.TrayIcon.ContextMenuStrip.Items.Insert(index,
                    new ToolStripLabel("Local Service (" + Environment.MachineName + ")")
                    {
                        Font = new Font(OverallStatus.Font, FontStyle.Bold)
                    }
                );
            });
        }

        protected override void WireEvents()
        {
            // The base wires the status, configure, PIN and logs clicks; the logs click lands in
            // the override below.
            base.WireEvents();

            PulseTray.UiInvoke(() =>
            {
                StartButton.Click += (sender, args) => StartService();
                StopButton.Click += (sender, args) => StopService();
            });
        }

        public override async Task<InstanceStatus> RefreshStatus()
        {
            // Reading Initialize.Value builds and wires the menu on the first call; later calls
            // reuse the cached result.
            if (!Initialize.Value)
                throw new InvalidOperationException($"Initalize() for {PulseUri} failed");

            // LogsFolder is null when no log path exists, and Directory.Exists(null) returns
            // false, which hides View logs.
            var status = new InstanceStatus
            {
                ViewLogsEnabled = Directory.Exists(LogsFolder)
            };

            // Decides whether the base web query runs after the service check; it is set only for
            // a running service or when there is no WMI.
            var queryWeb = false;
            try
            {
                var serviceStatus = await LocalServiceStatus.Query().ConfigureAwait(false);
                // A null query result is treated as not installed; the status link is disabled
                // because there is no engine page to open.
                if (serviceStatus is null)
                {
                    status.OverallStatus = "Service not installed";
                    status.OverallStatusLinkEnabled = false;
                }
                else
                {
                    status.AcceptServiceStart = serviceStatus.AcceptStart;
                    status.AcceptServiceStop = serviceStatus.AcceptStop;

                    if (serviceStatus.Started)
                    {
                        status.OverallStatus = "Service Running";
                        // LastSeen is updated whenever the service answered WMI, whether it is
                        // running or stopped.
                        LastSeen = DateTimeOffset.Now;
                        status.OverallStatusLinkEnabled = true;
                        queryWeb = true;
                    }
                    else
                    {
                        status.OverallStatus = $"Service {serviceStatus.State}";
                        LastSeen = DateTimeOffset.Now;
                        status.OverallStatusLinkEnabled = false;
                    }
                }
            }
            catch (NotImplementedException) // no WMI here (Mono): the service counts as not installed; a running engine answers on its web port
            {
                status.OverallStatus = "Service not installed";
                // The link stays at its default of enabled, since an engine may still answer on
                // the web port.
                queryWeb = true;
            }
            catch (Exception e)
            {
                // Any other failure skips the web query and reports the innermost exception's
                // message.
                status.OverallStatus = "Error getting service status: " + e.GetBaseException().Message;
                status.OverallStatusLinkEnabled = false;
            }

            PulseTray.UiInvoke(() =>
            {
                // HasValue controls visibility and the value controls Enabled. Null (not
                // installed, no WMI, or an error) hides the button, while false shows it greyed
                // out.
                StartButton.Visible = status.AcceptServiceStart.HasValue;
                StartButton.Enabled = status.AcceptServiceStart.GetValueOrDefault();
                StopButton.Visible = status.AcceptServiceStop.HasValue;
                StopButton.Enabled = status.AcceptServiceStop.GetValueOrDefault();

                ViewLogs.Visible = status.ViewLogsEnabled;

                // The Tag marks that the text has been shown once. When a web query follows, the
                // service text appears only on the very first refresh, so later refreshes don't
                // flash "Service Running" over the web status. Example: on the first refresh Tag
                // is null, so the service text is shown and then replaced by the web result; on
                // the next refresh Tag is "set" and this block is skipped.
                if (!queryWeb || OverallStatus.Tag?.ToString() != "set")
                {
                    OverallStatus.Text = status.OverallStatus;
                    OverallStatus.Tag = @"set";
                    OverallStatus.Enabled = status.OverallStatusLinkEnabled;
                }

                // Without a web query nothing would update the PIN, so a PIN from an earlier
                // refresh is hidden.
                if (!queryWeb)
                {
                    ActivationPin.Visible = false;
                }
            });

            // Passes the same status object on, so its service flags survive while the web result
            // overwrites OverallStatus.
            if (queryWeb)
                status = await RefreshStatusInternal(status).ConfigureAwait(false);

            return status;
        }

        /// <summary>
        /// Gives the first preferred log path that exists, or null when none exists.
        /// </summary>
        protected string LogsFolder
            => host.GetPreferredLogFilePaths(null).FirstOrDefault(x => x.Exists(Logger))?.FullPath;

        /// <summary>
        /// Opens the local folder rather than the web logs page; the base ShellExec would refuse a
        /// folder path as an invalid URL.
        /// </summary>
        protected override void ViewLogsClick(object sender, EventArgs args)
        {
            ShellExec(LogsFolder);
        }

        /// <summary>
        /// Unlike the base version, this skips the http/https check so that folder paths can be
        /// opened too.
        /// </summary>
        protected override void ShellExec(string filename)
        {
            using var p = new Process();
            p.StartInfo.UseShellExecute = true;
            p.StartInfo.FileName = filename;
            if (Environment.OSVersion.Platform == PlatformID.Unix) // Mono's shell execute fails for a URL or folder: xdg-open opens it
                p.StartInfo = new ProcessStartInfo("xdg-open", $"\"{filename}\"") { UseShellExecute = false };
            p.Start();
        }

        /// <summary>
        /// Any other command string is ignored.
        /// </summary>
        public void HandleRelaunchCommand(string command)
        {
            switch (command)
            {
                case "StopService":
                    StopService();
                    break;
                case "StartService":
                    StartService();
                    break;
            }
        }

        private void StartService()
        {
            try
            {
                // Start returns a bool task that the continuation reports on. Only exceptions
                // thrown before that task is returned reach the catch blocks below.
                LocalServiceControl.Start().ContinueWith(r =>
                {
                    if (r.Result)
                        PulseTray.DisplayInfo("Service started");
                    else
                        PulseTray.DisplayError("Failed to start", "Service did not start after 30s");
                });
            }
            catch (InvalidOperationException iox) when ((iox.InnerException as Win32Exception)?.NativeErrorCode == 5)
            {
                // Native error 5 is Win32 access denied. If the tray already runs as admin, a
                // relaunch would not help, so the error is shown; otherwise the tray asks for an
                // elevated relaunch that repeats this command.
                if (PulseTray.IsRunningAdmin)
                    PulseTray.DisplayError("Failed to start", iox);
                else
                    PulseTray.RequestRelaunchAsAdmin(new RelaunchAsAdminArgs
                    {
                        ServiceName = ServiceName,
                        Command = "StartService"
                    });
            }
            catch (Exception e)
            {
                PulseTray.DisplayError("Failed to start", e);
            }
        }

        /// <summary>
        /// Mirrors StartService, including the access-denied relaunch path with the "StopService"
        /// command.
        /// </summary>
        private void StopService()
        {
            try
            {
                LocalServiceControl.Stop().ContinueWith(r =>
                {
                    if (r.Result)
                        PulseTray.DisplayInfo("Service stopped");
                    else
                        PulseTray.DisplayError("Failed to stop", "Service did not stop after 30s");
                });
            }
            catch (InvalidOperationException iox) when ((iox.InnerException as Win32Exception)?.NativeErrorCode == 5)
            {
                // An admin tray that is still denied just shows the error.
                if (PulseTray.IsRunningAdmin)
                    PulseTray.DisplayError("Failed to stop", iox);
                else
                    PulseTray.RequestRelaunchAsAdmin(new RelaunchAsAdminArgs
                    {
                        ServiceName = ServiceName,
                        Command = "StopService"
                    });
            }
            catch (Exception e)
            {
                PulseTray.DisplayError("Failed to stop", e);
            }
        }
    }
}

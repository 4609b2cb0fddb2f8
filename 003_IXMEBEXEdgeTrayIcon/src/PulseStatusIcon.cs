/*
 * Builds a Windows notification-area icon whose context menu lists status entries for service
 * instances in two sections: a remote section and a local section, each marked by a separator,
 * followed by an Exit item. Instances are found, added and removed by searching the menu's own
 * Items collection. Each of these changes runs under a lock and is marshalled onto the menu's UI
 * thread through UiInvoke. While the menu is open, a background loop refreshes every listed
 * instance until the menu closes or ten minutes pass. Balloon notifications, the tray-opened event
 * and the relaunch-as-admin request let the hosting application react to the user.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace IXMEBEX.Edge.TrayIcon
{
    public class PulseTrayIcon
    {
        /// <summary>
        /// Pause between refresh rounds while the menu is open; it is read on every round, so a
        /// change applies from the next delay.
        /// </summary>
        protected TimeSpan TrayOpenRefreshInterval = TimeSpan.FromSeconds(2);

        /// <summary>
        /// Serialises the add and remove methods so one caller's find-then-insert cannot interleave
        /// with another caller's.
        /// </summary>
        readonly object _contextMenuStripLock = new object();

        /// <summary>
        /// The menu is built in a fixed order: header label, separator, RemoteFooter, LocalFooter,
        /// Exit. Remote entries are later inserted just above RemoteFooter and local entries just
        /// above LocalFooter, so both separators act as section anchors and must stay in Items.
        /// </summary>
        public PulseTrayIcon(bool isRunningAdmin, bool showIcon = true) {
            IsRunningAdmin = isRunningAdmin;
            TrayIcon = new NotifyIcon {
                Text = Application.ProductName,
                Icon = Icon.ExtractAssociatedIcon(AppDomain.CurrentDomain.FriendlyName),
                ContextMenuStrip = new ContextMenuStrip()
            };

            // NotifyIcon opens its ContextMenuStrip only on right click, so a left-button release
            // calls the non-public ShowContextMenu by reflection; if that method is not found, the
            // null-conditional call makes left click do nothing.
            TrayIcon.MouseUp += (sender, args) => {
                if (args.Button == MouseButtons.Left) {
                    typeof(NotifyIcon)
                        .GetMethod("ShowContextMenu", BindingFlags.Instance | BindingFlags.NonPublic)?.Invoke(TrayIcon,
                                                                                                             null);
                }
            };

            // The header shows the product name, with " (admin)" appended when elevated; its
            // tooltip adds the version and either the elevation note or the current user name.
            TrayIcon.ContextMenuStrip.Items.Add(
                new ToolStripLabel(Application.ProductName + (isRunningAdmin ? " (admin)" : ""),
                                   TrayIcon.Icon.ToBitmap()) {
                                                                 ToolTipText = Application.ProductName + " v"
                                                                             + Application.ProductVersion + " "
                                                                             + (isRunningAdmin
                                                                                    ? "(Running with Administrator access)"
                                                                                    : "(Running as " + Environment.UserName + ")")
                                                             });
            TrayIcon.ContextMenuStrip.Items.Add(new ToolStripSeparator());
            // Starts hidden; UpdateRemoteFooterVisible shows it only while at least one non-local
            // instance is listed.
            TrayIcon.ContextMenuStrip.Items.Add(RemoteFooter = new ToolStripSeparator {Visible = false});
            TrayIcon.ContextMenuStrip.Items.Add(LocalFooter = new ToolStripSeparator());
            TrayIcon.ContextMenuStrip.Items.Add(
                new ToolStripMenuItem("E&xit Service Monitor", null, (sender, args) => { Application.Exit(); }) {
                                                                                                                    ToolTipText
                                                                                                                        =
                                                                                                                        "Closes Tray Icon but not PRIVILIX IXMEBEX Service"
                                                                                                                });
            // Shared by the Opening, Closed and ApplicationExit handlers; each opening cancels the
            // previous source and replaces it, so only the newest refresh loop keeps running.
            CancellationTokenSource refreshCancellation = null;
            TrayIcon.ContextMenuStrip.Opening += (sender, args) => {
                refreshCancellation?.Cancel();
                // The ten-minute timeout ends the loop even if the menu stays open.
                refreshCancellation = new CancellationTokenSource(TimeSpan.FromMinutes(10));
                Task.Run(async () => {
                             try {
                                 // Each round takes a snapshot of the instance entries and starts
                                 // RefreshStatus on all of them at once. It then blocks until they
                                 // all finish and waits the interval. Cancellation during either
                                 // wait surfaces as one of the exceptions filtered below, which
                                 // ends the loop quietly.
                                 while (!refreshCancellation.IsCancellationRequested) {
                                     var instances = TrayIcon.ContextMenuStrip.Items.OfType<PulseInstanceUI>().ToList();
                                     var updateTasks =
                                         instances
                                            .Select(instance => {
                                                        try {
                                                            return instance.RefreshStatus();
                                                        } catch (Exception e) {
                                                            throw;
                                                        }
                                                    })
                                            .ToArray();
                                     Task.WaitAll(updateTasks, refreshCancellation.Token);
                                     await Task.Delay(TrayOpenRefreshInterval, refreshCancellation.Token);
                                 }
                             } catch (Exception e) when (e is TaskCanceledException || e is OperationCanceledException) {
                                 // ignore
                             }
                         });

                // Raised after the refresh loop has been started, on the thread that raised
                // Opening.
                OnTrayOpened?.Invoke(this, args);
            };
            // Closing stops the current loop; the next opening creates a fresh source.
            TrayIcon.ContextMenuStrip.Closed += (sender, args) => { refreshCancellation.Cancel(); };

            // On exit the refresh loop is stopped and the icon is hidden before the process goes
            // away.
            Application.ApplicationExit += (sender, args) => {
                refreshCancellation?.Cancel();
                refreshCancellation?.Dispose();
                if (TrayIcon != null) {
                    TrayIcon.Visible = false;
                }
            };

            // Visibility is applied last, once the menu and all handlers are in place.
            TrayIcon.Visible = showIcon;
        }

        public bool Visible {
            get => TrayIcon.Visible;
            set => TrayIcon.Visible = value;
        }

        public bool IsRunningAdmin { get; }

        /// <summary>
        /// Returns the existing entry whose PulseUri equals pulseUri, or creates one and inserts it
        /// just above RemoteFooter, so a repeated call leaves the menu unchanged. If the menu is
        /// disposed, UiInvoke skips the action and null is returned.
        /// </summary>
        public PulseInstanceUI AddRemote(Uri pulseUri, string hostname) {
            PulseInstanceUI instance = null;
            lock (_contextMenuStripLock) {
                UiInvoke(() => {
                             instance =
                                 TrayIcon.ContextMenuStrip.Items
                                         .OfType<PulseInstanceUI>()
                                         .FirstOrDefault(x => x.PulseUri == pulseUri);
                             if (instance == null) {
                                 instance = PulseInstanceUI.CreateRemote(this, pulseUri, hostname);
                                 var insertIdx = TrayIcon.ContextMenuStrip.Items.IndexOf(RemoteFooter);
                                 TrayIcon.ContextMenuStrip.Items.Insert(insertIdx, instance);
                                 UpdateRemoteFooterVisible();
                             }
                         });
            }

            return instance;
        }

        /// <summary>
        /// Removes every instance entry the predicate accepts, then recomputes RemoteFooter
        /// visibility. The matches are copied to a list first so that removing items does not
        /// change the collection being enumerated.
        /// </summary>
        public void RemoveRemote(Func<PulseInstanceUI, bool> predicate) {
            lock (_contextMenuStripLock) {
                UiInvoke(() => {
                             var removedInstances =
                                 TrayIcon.ContextMenuStrip.Items
                                         .OfType<PulseInstanceUI>()
                                         .Where(predicate)
                                         .ToList();
                             foreach (var removedInstance in removedInstances) {
                                 TrayIcon.ContextMenuStrip.Items.Remove(removedInstance);
                             }

                             UpdateRemoteFooterVisible();
                         });
            }
        }

        /// <summary>
        /// Removes only the first entry with a matching PulseUri, and recomputes footer visibility
        /// only when something was removed.
        /// </summary>
        public void RemoveRemote(Uri pulseUri) {
            lock (_contextMenuStripLock) {
                UiInvoke(() => {
                             var removed =
                                 TrayIcon.ContextMenuStrip.Items
                                         .OfType<PulseInstanceUI>()
                                         .FirstOrDefault(x => x.PulseUri == pulseUri);
                             if (removed != null) {
                                 TrayIcon.ContextMenuStrip.Items.Remove(removed);
                                 UpdateRemoteFooterVisible();
                             }
                         });
            }
        }

        /// <summary>
        /// Same find-or-insert pattern as AddRemote, keyed by ServiceName and placed above
        /// LocalFooter; remote footer visibility is not recomputed here.
        /// </summary>
        public LocalPulseInstanceUI AddLocal(string serviceName)
        {
            LocalPulseInstanceUI instance = null;
            lock (_contextMenuStripLock)
            {
                UiInvoke(() => {
                    instance =
                        TrayIcon.ContextMenuStrip.Items
                            .OfType<LocalPulseInstanceUI>()
                            .FirstOrDefault(x => x.ServiceName == serviceName);
                    if (instance == null)
                    {
                        instance = LocalPulseInstanceUI.CreateLocal(this, serviceName);
                        var insertIdx = TrayIcon.ContextMenuStrip.Items.IndexOf(LocalFooter);
                        TrayIcon.ContextMenuStrip.Items.Insert(insertIdx, instance);

                    }
                });
            }

            return instance;
        }

        /// <summary>
        /// Removes the first local entry with that service name; an unknown name changes nothing.
        /// </summary>
        public void RemoveLocal(string serviceName)
        {
            lock (_contextMenuStripLock)
            {
                UiInvoke(() => {
                    var removed =
                        TrayIcon.ContextMenuStrip.Items
                            .OfType<LocalPulseInstanceUI>()
                            .FirstOrDefault(x => x.ServiceName == serviceName);
                    if (removed != null)
                    {
                        TrayIcon.ContextMenuStrip.Items.Remove(removed);
                    }
                });
            }
        }

        /// <summary>
        /// Runs the action on the thread that owns the context menu: directly when already on it,
        /// otherwise through a blocking Invoke, so its effects are visible when this returns. Once
        /// the menu is disposed or disposing, the action is silently dropped.
        /// </summary>
        public void UiInvoke(Action invokeAction)
        {
            if (TrayIcon.ContextMenuStrip.IsDisposed || TrayIcon.ContextMenuStrip.Disposing)
            {
                return;
            }
            if (TrayIcon.ContextMenuStrip.InvokeRequired) {
                TrayIcon.ContextMenuStrip.Invoke(invokeAction);
            } else {
                invokeAction();
            }
        }

        /// <summary>
        /// timeout is in milliseconds and is used both for the balloon and as the longest wait for
        /// the temporary icon.
        /// </summary>
        void ShowBalloonTip(
            string title, string text, ToolTipIcon icon, int timeout = 5000) {
            // Windows tray does not allow displaying a notification so newly added tray icons first have to become visible in the tray before showing the notification.
            // As a work-around, if the tray icon is not visible, we create a temporary transient unnamed tray icon to display the notification.
            UiInvoke(() => {
                         if (TrayIcon.Visible) {
                             TrayIcon.ShowBalloonTip(timeout, title, text, icon);
                         } else {
                             var tempIcon = new NotifyIcon {
                                                               Text
                                                                   = string.Empty,
                                                               Icon
                                                                   = Properties
                                                                      .Resources
                                                                      .BlankIcon,
                                                               Visible
                                                                   = true
                                                           };
                             try {
                                 // ReSharper disable once UseObjectOrCollectionInitializer
                                 var hideTempIcon = new AutoResetEvent(false);
                                 // Either a click on the temporary icon or the balloon closing
                                 // ends the wait early; otherwise it ends after timeout.
                                 tempIcon.Click += (sender, args) => { hideTempIcon.Set(); };
                                 tempIcon.BalloonTipClosed +=
                                     (sender, args) => { hideTempIcon.Set(); };
                                 tempIcon.ShowBalloonTip(
                                                         timeout, title, text, icon);
                                 hideTempIcon.WaitOne(timeout);
                             } finally {
                                 // Hiding in finally removes the temporary icon even if showing
                                 // the balloon or waiting throws.
                                 tempIcon.Visible = false;
                             }
                         }
                     });
        }

        public void DisplayInfo(string title, string text) {
            ShowBalloonTip(title, text, ToolTipIcon.Info);
        }

        public void DisplayInfo(string text) {
            ShowBalloonTip(null, text, ToolTipIcon.Info);
        }

        public void DisplayError(string title, string text) {
            ShowBalloonTip(title, text, ToolTipIcon.Error);
        }

        /// <summary>
        /// Joins the message and the inner exception's message with a space; with no inner
        /// exception the text ends in a trailing space.
        /// </summary>
        public void DisplayError(string title, Exception exception) {
            ShowBalloonTip(title, exception.Message + " " + exception.InnerException?.Message, ToolTipIcon.Error);
        }

        public event EventHandler OnTrayOpened;
        public event EventHandler<RelaunchAsAdminArgs> OnRelaunchAsAdmin;

        /// <summary>
        /// Only raises OnRelaunchAsAdmin; the subscriber performs the relaunch, and with no
        /// subscriber nothing happens.
        /// </summary>
        public void RequestRelaunchAsAdmin(RelaunchAsAdminArgs args) {
            OnRelaunchAsAdmin?.Invoke(this, args);
        }

        public NotifyIcon TrayIcon { get; }
        ToolStripSeparator RemoteFooter { get; }
        ToolStripSeparator LocalFooter { get; }

        /// <summary>
        /// Counts all instance entries and those that are LocalPulseInstanceUI. For example, 3
        /// entries with 1 local gives 2 and shows the footer, while 1 entry with 1 local gives 0
        /// and hides it.
        /// </summary>
        void UpdateRemoteFooterVisible() {
            var list = TrayIcon.ContextMenuStrip.Items.OfType<PulseInstanceUI>().ToList();

            var countLocal = list.OfType<LocalPulseInstanceUI>().Count();
            var countTotal = list.Count();

            RemoteFooter.Visible = (countTotal - countLocal) > 0;
        }
    }

    /// <summary>
    /// Carries the service name and command for an elevated relaunch. Both setters reject spaces
    /// because RelaunchAsAdmin joins the two values into a single space-separated argument string.
    /// </summary>
    public class RelaunchAsAdminArgs {
        string _serviceName;
        string _command;

        public string ServiceName {
            get => _serviceName;
            set {
                // null is accepted; only a value that contains a space throws.
                if (value != null && value.Contains(" ")) {
                    throw new InvalidEnumArgumentException("Cannot contain spaces");
                }
                _serviceName = value;
            }
        }

        public string Command {
            get => _command;
            set {
                if (value != null && value.Contains(" ")) {
                    throw new InvalidEnumArgumentException("Cannot contain spaces");
                }
                _command = value;
            }
        }
    }
}

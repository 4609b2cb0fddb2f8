/*
 * Hosts the tray icon as a WinForms application context in one of three modes. The main instance
 * lists the local service, optionally scans for remote instances and handles elevation; the other
 * two modes show a single status or error balloon. Each mode builds the context, schedules its
 * work on a background task and then blocks the calling thread in Application.Run; the
 * single-balloon modes end the process with Environment.Exit from that task. Remote scans are
 * serialised by a semaphore and throttled by holding it for five minutes after each scan.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.TrayIcon.Configuration;
using IXMEBEX.Edge.TrayIcon.Remote;

namespace IXMEBEX.Edge.TrayIcon
{
    /// <summary>
    ///     Program class. Wraps application functionality for windows tray.
    /// </summary>
    public class TrayIconAppContext : ApplicationContext {
        /// <summary>
        /// Remote scanning uses the configured setting when present and the default otherwise. When
        /// relaunchArgs names the local service, its command is passed to the local entry before
        /// the message loop starts.
        /// </summary>
        public static void RunMainInstance(RelaunchAsAdminArgs relaunchArgs) {
            var context = new TrayIconAppContext(showIcon: true);
            // main instance adds the local instance
            var localInstance = context.TrayIcon.AddLocal("IXMEBEXPulse");
            if (context.Config.RemoteEnabled ?? TrayIconDefaultConfig.RemoteEnabled) {
                // spawn the remote scan....
                context.RefreshRemotesAsync();
                // ... and also every time the tray is opened
                context.TrayIcon.OnTrayOpened += (sender, args) => { context.RefreshRemotesAsync(); };
            }

            context.TrayIcon.OnRelaunchAsAdmin += (sender, args) => { context.RelaunchAsAdmin(args); };

            context.TrayIcon.Visible = true;
            if (relaunchArgs != null && relaunchArgs.ServiceName == localInstance.ServiceName) {
                localInstance.HandleRelaunchCommand(relaunchArgs.Command);
            }
            Task.Run(async () => {
                         // give the gui a chance to show before displaying a balloon notification
                         // if it's not shown, the notification will appear detached in the corner
                         await Task.Delay(TimeSpan.FromSeconds(5));
                         await context.ShowLocalStatus(localInstance);
                     });
            Application.Run(context);
        }

        /// <summary>
        /// The icon is created hidden, so the status balloon goes through the temporary-icon path
        /// of ShowBalloonTip, and the process exits once that balloon is done.
        /// </summary>
        public static void RunCurrentStatusAndExit() {
            var context = new TrayIconAppContext(showIcon: false);
            var localInstance = context.TrayIcon.AddLocal("IXMEBEXPulse");
            Task.Run(
                     async () => {
                         // this is the main thread for the status display, so hide the tray icon
                         context.TrayIcon.Visible = false;
                         await context.ShowLocalStatus(localInstance, true);
                         Environment.Exit(0);
                     });
            Application.Run(context);
        }

        /// <summary>
        /// Same pattern for a single error balloon; Application.Run keeps a message loop alive only
        /// until Environment.Exit ends the process.
        /// </summary>
        public static void ShowErrorAndExit(string errorText, string errorTitle = null) {
            var context = new TrayIconAppContext(showIcon: false);

            Task.Run(() => {
                         context.TrayIcon.Visible = false;
                         context.TrayIcon.DisplayError(errorTitle, errorText);
                         Environment.Exit(0);
                     });
            Application.Run(context);
        }

        /// <summary>
        /// An entry is dropped when its latest refresh started more than this long after it was
        /// last seen.
        /// </summary>
        readonly TimeSpan LastSeenRemoveThreshold = TimeSpanExtensions.Minutes(5);
        /// <summary>
        /// Time the scan lock is still held after a scan finishes; refreshes requested within this
        /// window get no scan.
        /// </summary>
        readonly TimeSpan MinTimeBetweenRefreshRemotes = TimeSpanExtensions.Minutes(5);

        /// <summary>
        /// Single slot: only one scan runs at a time, and a refresh that cannot take it within one
        /// second does nothing.
        /// </summary>
        readonly SemaphoreSlim _refreshRemotesLock = new SemaphoreSlim(1, 1);

        /// <summary>
        /// The status-only run prefixes the overall status with "Current status: ". When the
        /// activation PIN is non-blank, the status becomes the balloon title and the PIN becomes
        /// its text.
        /// </summary>
        async Task ShowLocalStatus(LocalPulseInstanceUI localInstance, bool statusOnlyRun = false) {
            var status = await localInstance.RefreshStatus();
            var statusText = statusOnlyRun
                                 ? "Current status: " + status.OverallStatus
                                 : status.OverallStatus;
            if (string.IsNullOrWhiteSpace(status.ActivationPin)) {
                TrayIcon.DisplayInfo(statusText);
            } else {
                TrayIcon.DisplayInfo(statusText,
                                     "Activation PIN: " +
                                     status.ActivationPin);
            }
        }

        /// <summary>
        /// For example, 8 processors allow 256 concurrent probes.
        /// </summary>
        static int MaxConcurrentRemotes => Environment.ProcessorCount * 32;

        /// <summary>
        /// First prunes stale remotes: last seen at minute 0 and last update started at minute 6
        /// gives 6 minutes, over the 5-minute threshold, so that entry is removed. The result is
        /// true only when a scan ran, and false when the lock stayed busy or the wait did not
        /// succeed.
        /// </summary>
        public Task<bool> RefreshRemotesAsync() {
            TrayIcon.RemoveRemote(instance =>
                                      instance.LastSeen.HasValue
                                      && instance.LastUpdateStarted.HasValue
                                      && instance.LastUpdateStarted.Value.Subtract(instance.LastSeen.Value)
                                      > LastSeenRemoveThreshold);

            return _refreshRemotesLock.WaitAsync(TimeSpanExtensions.Seconds(1))
                                      .ContinueWith(
                                                    async r => {
                                                        if (r.IsCompleted && !r.IsCanceled && !r.IsFaulted) {
                                                            var willRun = r.Result;
                                                            if (willRun) {
                                                                try {
                                                                    var localRanges =
                                                                        RemotePulseScanner.GetLocalRanges().ToList();
                                                                    using (var cancellation = new CancellationTokenSource()) {
                                                                        // Probes every address of every local range; each
                                                                        // hit goes through AddRemote, which ignores URIs
                                                                        // already listed.
                                                                        await RemotePulseScanner.DiscoverPulseInstancesAsync(
                                                                         localRanges.SelectMany(x => x),
                                                                         cancellation.Token,
                                                                         foundRemote => {
                                                                             TrayIcon.AddRemote(foundRemote.Uri, foundRemote.Hostname);
                                                                         },
                                                                         maxConcurrent: MaxConcurrentRemotes);
                                                                        // Holding the lock through this delay is what
                                                                        // throttles scans to one per window.
                                                                        await Task.Delay(MinTimeBetweenRefreshRemotes,
                                                                                         cancellation.Token);
                                                                        return true;
                                                                    }
                                                                } finally {
                                                                    // Released in finally so that a failed scan does not
                                                                    // block later refreshes.
                                                                    _refreshRemotesLock.Release();
                                                                }
                                                            }
                                                        }
                                                        return false;
                                                    }).Unwrap();
        }

        /// <summary>
        /// Elevation is checked once here and stays fixed for the life of the icon; Config combines
        /// the file located by FindAndLoad with the defaults.
        /// </summary>
        TrayIconAppContext(bool showIcon) {
            TrayIcon = new PulseTrayIcon(IsAdministrator(), showIcon);
            Config = new TrayIconEffectiveConfig(
                                                 TrayIconConfigFile.FindAndLoad(),
                                                 TrayIconDefaultConfig.Default);
        }

        PulseTrayIcon TrayIcon { get; }

        public ITrayIconConfig Config { get; }

        public static bool IsAdministrator() {
            return new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
        }

        /// <summary>
        /// Starts this executable with the runas verb and passes the current process id, service
        /// name and command as arguments. The icon is hidden while this waits up to 20 seconds for
        /// the elevated process. An exit within that time is reported with its exit code; otherwise
        /// the message says the new process failed to take over. The icon is shown again either
        /// way, and a launch exception is reported through DisplayError.
        /// </summary>
        public void RelaunchAsAdmin(RelaunchAsAdminArgs args) {
            var currentProcess = Process.GetCurrentProcess();
            var program = currentProcess.MainModule.FileName;

            try {
                var elevatedProcess = Process.Start(new ProcessStartInfo(program) {
                                                                                      Verb = "runas",
                                                                                      // note: we're passing along our process-ID as the first argument
                                                                                      Arguments =
                                                                                          $"{currentProcess.Id} {args.ServiceName} {args.Command}"
                                                                                  });
                if (elevatedProcess == null) {
                    TrayIcon.DisplayError("Failed to launch as admin",
                                                        "Process failed to launch (no error information)");
                    return;
                }

                TrayIcon.Visible = false;

                var success = elevatedProcess.WaitForExit(20000);
                TrayIcon.DisplayError("Failed to launch as admin",
                                                    success
                                                        ? $"Failed to launch as administrator, app exited with {elevatedProcess.ExitCode}"
                                                        : $"Launched process failed to take over as admin");

                TrayIcon.Visible = true;
            } catch (Exception win32Exception) {
                TrayIcon.DisplayError("Failed to launch as admin",
                                                    win32Exception);
            }
        }
    }
}

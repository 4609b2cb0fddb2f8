/*
 * Entry point of the tray application, which is also started again for elevated relaunches. The
 * arguments are a PID, a service name and a command; when a PID is present, that process is killed
 * first and valid relaunch arguments are required. A named mutex keyed on the product name allows
 * one main instance; a later copy either reports an error or shows the current status and exits.
 * The mutex owner sets up WinForms and runs the main context with any relaunch request.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Common.Transition;
using IXMEBEX.Edge.TrayIcon.WebClient;
using NLog;
using NLog.Conditions;
using System;
using System.Diagnostics;
using System.Threading;
using System.Windows.Forms;
using Form = System.Windows.Forms.Form;

namespace IXMEBEX.Edge.TrayIcon
{
    internal static class Program
    {
        private class WmCloseFilter : IMessageFilter
        {
            private const uint WM_CLOSE = 0x0010U;

            public bool PreFilterMessage(ref Message m)
            {
                // WM_CLOSE sent to any window of the application exits the whole application;
                // returning true consumes the message.
                if (m.Msg != WM_CLOSE) return false;
                Application.Exit();
                return true;
            }
        }

        /// <summary>
        ///     The main entry point for the application.
        /// </summary>
        [STAThread]
        private static void Main(string[] args)
        {
            var pid = GetIntegerArg(args, 0);
            var relaunch = ParseRelaunchArguments(args);
            if (pid.HasValue)
            {
                // A PID without a service name and command is rejected.
                if (relaunch is null)
                    TrayIconAppContext.ShowErrorAndExit(
                        "Invalid arguments passed", $"Cannot run {Application.ProductName}");

                try
                {
                    Process.GetProcessById(pid.Value).Kill();
                    // A second lookup throws ArgumentException if the process has already gone.
                    // The wait lets the old instance release the mutex before it is requested
                    // below.
                    Process.GetProcessById(pid.Value).WaitForExit(5000); 
                }
                catch (ArgumentException) { /* Not running, ignore */ }
                catch (Exception e)
                {
                    TrayIconAppContext.ShowErrorAndExit(
                        $"Cannot terminate PID {pid.Value}: {e.GetBaseException().Message}",
                        $"Cannot run {Application.ProductName}");
                }
            }

            // initiallyOwned is true, and hasHandle comes back false when another process already
            // holds the mutex.
            using var mutex = new Mutex(true, Application.ProductName, out var hasHandle);
            if (!hasHandle)
            {
                if (relaunch != null && relaunch.Command.IsNullOrWhiteSpace())
                    TrayIconAppContext.ShowErrorAndExit(
                        "Another instance already running", $"Cannot run {Application.ProductName}");
                else
                    TrayIconAppContext.RunCurrentStatusAndExit();
            }
            else
            {
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                Application.AddMessageFilter(new WmCloseFilter());

                TrayIconAppContext.RunMainInstance(relaunch);
            }
        }

        /// <summary>
        /// Returns null unless both argument 1 and argument 2 are non-blank; for example "1234 svc
        /// StartService" gives service "svc" and command "StartService".
        /// </summary>
        private static RelaunchAsAdminArgs ParseRelaunchArguments(string[] args)
        {
            var relaunch = new RelaunchAsAdminArgs
            {
                ServiceName = GetStringArg(args, 1),
                Command = GetStringArg(args, 2)
            };
            return string.IsNullOrWhiteSpace(relaunch.ServiceName) || string.IsNullOrWhiteSpace(relaunch.Command)
                ? null
                : relaunch;
        }

        /// <summary>
        /// Returns null when the argument is missing or not an integer.
        /// </summary>
        private static int? GetIntegerArg(string[] args, int position)
            => args.Length > position && int.TryParse(args[position], out var arg) ? arg : (int?)null;

        private static string GetStringArg(string[] args, int position)
            => args.Length > position ? args[position] : null;
    }
}

/*
 * Installs, removes and checks a Linux service as an Upstart job file at
 * /etc/init/<ServiceName>.conf. The job is controlled through initctl: start and stop use 'initctl
 * start|stop <name>', and install and uninstall both finish with 'initctl reload-configuration' so
 * Upstart picks up the added or deleted job.
 */
using System;
using System.IO;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Common;
using NLog;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public class LinuxUpstartHostPlatform : LinuxHostPlatform
    {
        public LinuxUpstartHostPlatform(Logger log) : base(log) { }

        protected override string ServiceStartParams { get { return $"start {ServiceName}"; } }
        protected override string ServiceStopParams { get { return $"stop {ServiceName}"; } }
        protected override string ServiceControlExec { get { return "initctl"; } }

        public override string ToString()
        {
            return "Linux (Upstart)";
        }

        /// <summary>
        /// The job starts once local filesystems are mounted and a non-loopback interface is up,
        /// and stops on runlevels 0, 1 and 6. It raises the open-file limit to 90000 soft and hard.
        /// 'respawn limit 10 5' makes Upstart stop respawning after 10 restarts within 5 seconds.
        /// The user line, with the "setuid " prefix, sets the account the job runs as. The exec
        /// line leaves the path and parameters unquoted.
        /// </summary>
        public override ExitCode InstallService(string configLocation)
        {
            var executablePath = GetMainExecutablePath(Logger);
            var execParameters = GetExecParameters(configLocation);
            var userLine = GetUserLine(Logger, "setuid ");

            //http://upstart.ubuntu.com/cookbook/#expect-stop

            string script = $"# {ServiceName}.conf\r\n\r\n" +
                            $"description \"{ServiceDisplayName}\"\r\n\r\n" +

                            $"start on (local-filesystems and net-device-up IFACE!=lo)\r\n" +
                            $"stop on runlevel [016]\r\n" +
                            $"# Reset ulimit for both soft and hard limits or else error with too many open files may occur\r\n" +
                            $"limit nofile 90000 90000\r\n" +
                            $"\r\n" +
                            $"respawn\r\n" +
                            $"respawn limit 10 5\r\n" +
                            $"\r\n" +
                            userLine + "\r\n" +
                            $"exec {executablePath} {execParameters}\r\n" +

                            $"";

            WriteFileAndSetPermissions(ServiceFile(ServiceName), script, UnixFilePermissions.Executable770);

            Logger.Info("Reloading upstart service configuration");
            // Upstart must re-read /etc/init for the new job to become known. A non-zero exit
            // returns InstallServiceFailed, but the job file stays written.
            var execResult = ProcessHelper.ExecProcess(Logger, ServiceControlExec, "reload-configuration", 120000, false, true);
            if (execResult.ExitCode == 0)
            {
                Logger.Info("Service installed successfully");
                return ExitCode.Success;
            }
            else
            {
                Logger.Error($"Service failed to install: {execResult.StandardError} (code {execResult.ExitCode})");
                return ExitCode.InstallServiceFailed;
            }
        }

        public override bool IsServiceInstalledAndRunning()
        {
            // The status output is filtered for the 'start/running' state that Upstart reports for
            // a running job. A zero exit code with non-blank output counts as running; a null
            // result counts as not running.
            var result = ProcessHelper.ExecProcess(Logger, "service", $"{ServiceName} status | grep -i \"start/running\"", 120000, false, true);
            if (result?.ExitCode == 0)
            {
                return !String.IsNullOrWhiteSpace(result?.StandardOutput);
            }

            return false;
        }

        /// <summary>
        /// The job file is deleted before reloading so that Upstart drops the job. The config file
        /// is removed only after both steps succeed. Deletion and reload failures return distinct
        /// exit codes.
        /// </summary>
        public override ExitCode UninstallService(bool removeConfigFile, string overideConfigFilePath = null)
        {
            var serviceFile = ServiceFile(ServiceName);

            try
            {
                Logger.Info("Deleting " + serviceFile);
                // File.Delete does not throw for a file that is already missing, so a repeated
                // uninstall still reaches the reload step.
                File.Delete(serviceFile);
            }
            catch (Exception e)
            {
                Logger.Error("Failed removing service file " + serviceFile + ": " + e.GetMessages());
                return ExitCode.UninstallServiceFailedRemoving;
            }

            Logger.Info("Reloading upstart service configuration");
            var execResult = ProcessHelper.ExecProcess(Logger, ServiceControlExec, "reload-configuration", 120000, false, true);
            if (execResult.ExitCode == 0)
            {
                UninstallConfigFile(removeConfigFile, overideConfigFilePath);
                Logger.Info("Service uninstalled successfully");
                return ExitCode.Success;
            }
            else
            {
                Logger.Error($"Failed reloading services: {execResult.StandardError} (code {execResult.ExitCode})");
                return ExitCode.UninstallServiceFailedDaemonReload;
            }
        }

        /// <summary>
        /// Upstart loads jobs from /etc/init by '.conf' suffix, e.g. "edge" gives
        /// "/etc/init/edge.conf".
        /// </summary>
        private string ServiceFile(string serviceName)
        {
            var sep = Path.DirectorySeparatorChar;
            return Path.Combine(sep.ToString(), "etc", "init", serviceName + ".conf");
        }
    }
}

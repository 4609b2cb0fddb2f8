/*
 * Installs, removes and checks a Linux service as a SysV init script that runs the engine under
 * the external /usr/bin/daemon supervisor. InstallService builds the script from the executable
 * path, the exec parameters and an optional user line, writes it to /etc/init.d/<ServiceName>, and
 * registers it with update-rc.d. UninstallService deregisters it with update-rc.d and only then
 * removes the config file. IsServiceInstalledAndRunning asks the script itself, through the
 * 'service' command, for its status. The start and stop argument properties supply the 'service
 * <name> start|stop' form of the command.
 */
using System;
using System.IO;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Common;
using NLog;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public class LinuxSysVHostPlatform : LinuxHostPlatform
    {
        /// <summary>
        /// Arguments passed to the 'service' executable named in ServiceControlExec; for a service
        /// named edge they are "edge start" and "edge stop", matching the case labels in the
        /// generated script.
        /// </summary>
        protected override string ServiceStartParams { get { return $"{ServiceName} start"; } }
        protected override string ServiceStopParams { get { return $"{ServiceName} stop"; } }
        protected override string ServiceControlExec { get { return "service"; } }

        public override string ToString()
        {
            return "Linux (SysV)";
        }

        public LinuxSysVHostPlatform(Logger log) : base(log) { }

        /// <summary>
        /// The script is written and made executable before update-rc.d runs. If update-rc.d fails,
        /// InstallServiceFailed is returned and the script file stays in /etc/init.d.
        /// </summary>
        public override ExitCode InstallService(string configFilePath)
        {
            // The name becomes a file name, the LSB 'Provides:' value and an unquoted argument to
            // update-rc.d and service, so a space would split it into separate words.
            if (ServiceName.Contains(" ")) throw new ArgumentException("Service name cannot contain spaces", nameof(ServiceName));

            var executablePath = GetMainExecutablePath(Logger);
            var execParameters = GetExecParameters(configFilePath);
            // The returned line is inserted verbatim into the script. There $user drives the chown
            // of the pidfile directory and the --user option of daemon; if no non-empty user is
            // set, both are skipped and the process runs as the invoking root user.
            string userLine = GetUserLine(Logger, "user=");

            // The LSB header between BEGIN and END INIT INFO is what update-rc.d reads to pick the
            // runlevels: start in 2–5, stop in 0, 1 and 6. Process supervision is delegated to
            // daemon with --respawn, a pidfile directory under /var/run and stdout/stderr sent to
            // syslog. The pidfile directory and the --name value both use the fixed name set in
            // the script, not ServiceName. execParameters is appended unquoted after "$command",
            // so the shell word-splits it into separate arguments. start, stop and restart exit
            // with 2 unless run as root; status and unknown verbs exit 1 when not applicable.
            string script = "#!/bin/sh\r\n" +
                            "#### BEGIN INIT INFO\r\n" +
                            $"# Provides:          {ServiceName}\r\n" +
                            "# Required-Start:    $local_fs $network $named $time $syslog\r\n" +
                            "# Required-Stop:     $local_fs $network $named $time $syslog\r\n" +
                            "# Default-Start:     2 3 4 5\r\n" +
                            "# Default-Stop:      0 1 6\r\n" +
                            $"# Description:       SysV init script for {ServiceDisplayName}\r\n" +
                            "### END INIT INFO\r\n" +
                            "#\r\n" +
                            "# The daemon's name (to ensure uniqueness and for stop, restart and status)\r\n" +
                            "name=\"dcapulse\"  \r\n" +
                            "# The path of the client executable\r\n" +
                            $"command=\"{executablePath}\"  \r\n" +
                            "# The path of the daemon executable\r\n" +
                            "daemon=\"/usr/bin/daemon\"\r\n" +
                            "\r\n" +
                            "[ -x \"$daemon\" ] || { echo \"Error: Cannot find $daemon (you may need to install the '$daemon' package)\"; exit 1; }\r\n" +
                            "[ -x \"$command\" ] || { echo \"Error: Cannot find $command\"; exit 1; }\r\n" +
                            "\r\n" +
                            "# Any command line arguments for the daemon executable (when starting)\r\n" +
                            "daemon_start_args=\"\" \r\n" +
                            "# The pidfile directory (need to force this so status works for normal users)\r\n" +
                            "pidfiles=\"/var/run/$name\"  \r\n" +
                            "# The user[:group] to run as (if not to be run as root)\r\n" +
                            userLine + "\r\n" +
                            "# The path to chroot to (otherwise /)\r\n" +
                            "chroot=\"\"  \r\n" +
                            "# The path to chdir to (otherwise /)\r\n" +
                            "chdir=\"\" \r\n" +
                            "# The umask to adopt, if any\r\n" +
                            "umask=\"\"  \r\n" +
                            "# The syslog facility or filename for the client's stdout (otherwise discarded)\r\n" +
                            "stdout=\"daemon.info\"  \r\n" +
                            "# The syslog facility or filename for the client's stderr (otherwise discarded)\r\n" +
                            "stderr=\"daemon.err\"\r\n" +
                            "\r\n" +
                            "case \"$1\" in  \r\n" +
                            "    start)\r\n" +
                            "        [ $(id -u) = 0 ] || { echo \"Error: Must be run as root\"; exit 2; }\r\n" +
                            "        \r\n" +
                            "        # ensure pidfiles directoy exists, and is writable by our user\r\n" +
                            "        mkdir -p $pidfiles\r\n" +
                            "        [ -n \"$user\" ] && chown $user $pidfiles\r\n" +
                            "\r\n" +
                            "        if \"$daemon\" --running --name \"$name\" --pidfiles \"$pidfiles\"\r\n" +
                            "        then\r\n" +
                            "            echo \"$name is already running.\"\r\n" +
                            "        else\r\n" +
                            "            # Reset ulimit for both soft and hard limits or else error with too many open files may occur\r\n" +
                            "            ulimit -Hn 90000 || true\r\n" +
                            "            ulimit -Sn 90000 || true\r\n" +
                            "            echo -n \"Starting $name...\"\r\n" +
                            "            \"$daemon\" --respawn $daemon_start_args \\\r\n" +
                            "                --name \"$name\" --pidfiles \"$pidfiles\" \\\r\n" +
                            "                ${user:+--user $user} ${chroot:+--chroot $chroot} \\\r\n" +
                            "                ${chdir:+--chdir $chdir} ${umask:+--umask $umask} \\\r\n" +
                            "                ${stdout:+--stdout $stdout} ${stderr:+--stderr $stderr} \\\r\n" +
                            "                -- \\\r\n" +
                            "                \"$command\" " + execParameters + "\r\n"+
                            "            echo done.\r\n" +
                            "        fi\r\n" +
                            "        ;;\r\n" +
                            "\r\n" +
                            "    stop)\r\n" +
                            "        [ $(id -u) = 0 ] || { echo \"Error: Must be run as root\"; exit 2; }\r\n" +
                            "        \r\n" +
                            "        if [ -d \"$pidfiles\" ] && \"$daemon\" --running --name \"$name\" --pidfiles \"$pidfiles\"\r\n" +
                            "        then\r\n" +
                            "            echo -n \"Stopping $name...\"\r\n" +
                            "            \"$daemon\" --stop --name \"$name\" --pidfiles \"$pidfiles\"\r\n" +
                            "            echo done.\r\n" +
                            "        else\r\n" +
                            "            echo \"$name is not running.\"\r\n" +
                            "        fi\r\n" +
                            "        ;;\r\n" +
                            "\r\n" +
                            "    restart|reload)\r\n" +
                            "        [ $(id -u) = 0 ] || { echo \"Error: Must be run as root\"; exit 2; }\r\n" +
                            "\r\n" +
                            "        if [ -d \"$pidfiles\" ] && \"$daemon\" --running --name \"$name\" --pidfiles \"$pidfiles\"\r\n" +
                            "        then\r\n" +
                            "            echo -n \"Restarting $name...\"\r\n" +
                            "            \"$daemon\" --restart --name \"$name\" --pidfiles \"$pidfiles\"\r\n" +
                            "            echo done.\r\n" +
                            "        else\r\n" +
                            "            echo \"$name is not running.\"\r\n" +
                            "            exit 1\r\n" +
                            "        fi\r\n" +
                            "        ;;\r\n" +
                            "\r\n" +
                            "    status)\r\n" +
                            "        if [ -d \"$pidfiles\" ] && \"$daemon\" --running --name \"$name\" --pidfiles \"$pidfiles\"\r\n" +
                            "        then\r\n" +
                            "            echo \"$name is running.\"\r\n" +
                            "        else\r\n" +
                            "            \"$daemon\" --running --name \"$name\" --pidfiles \"$pidfiles\" --verbose\r\n" +
                            "            exit 1\r\n" +
                            "        fi\r\n" +
                            "        ;;\r\n" +
                            "\r\n" +
                            "    *)\r\n" +
                            "        echo \"usage: $0 <start|stop|restart|status>\" >&2\r\n" +
                            "        exit 1\r\n" +
                            "esac\r\n" +
                            "\r\n" +
                            "exit 0  ";

            // The script is assembled with CRLF, but sh would read a trailing carriage return as
            // part of each word. The shebang interpreter would then be "/bin/sh\r", so every line
            // is normalised to LF before writing.
            script = script.Replace("\r\n", "\n");
            var filename = ServiceFile(ServiceName);
            Logger.Info("Writing " + filename);
            // Init scripts are executed directly by 'service' and at boot, so the file must carry
            // execute permission.
            WriteFileAndSetPermissions(filename, script, UnixFilePermissions.Executable770);
            
            Logger.Info("Enabling service " + ServiceName);
            // when using daemon, we must use the daemon exec itself to run, and we can just send on the service name
            var execResult = ProcessHelper.ExecProcess(Logger, "update-rc.d", $"{ServiceName} defaults", 120000, false, true);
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

        /// <summary>
        /// Removal order matters: the runlevel links are removed first, and the config file is
        /// touched only when that succeeds. Any non-zero exit returns
        /// UninstallServiceFailedRemoving with the config left in place.
        /// </summary>
        public override ExitCode UninstallService(bool removeConfigFile, string overideConfigFilePath = null)
        {
            var serviceFile = ServiceFile(ServiceName);

            Logger.Info("Removing service " + ServiceName);
            // when using daemon, we must use the daemon exec itself to run, and we can just send on the service name
            var execResult = ProcessHelper.ExecProcess(Logger, "update-rc.d", $"-f {ServiceName} remove", 120000, false, true);
            if (execResult.ExitCode != 0)
            {
                Logger.Error($"Failed removing service: {execResult.StandardError} (code {execResult.ExitCode})");
                return ExitCode.UninstallServiceFailedRemoving;
            }

            UninstallConfigFile(removeConfigFile, overideConfigFilePath);
            Logger.Info("Service uninstalled successfully");
            return ExitCode.Success;
        }

        /// <summary>
        /// Builds an absolute path by rooting Path.Combine at the directory separator, e.g. "edge"
        /// gives "/etc/init.d/edge" on Linux.
        /// </summary>
        private string ServiceFile(string serviceName)
        {
            var sep = Path.DirectorySeparatorChar;
            return Path.Combine(sep.ToString(), "etc", "init.d", serviceName);
        }

        /// <summary>
        /// The generated script's status branch prints "&lt;name&gt; is running." and exits 0 only
        /// when daemon reports the process as running; otherwise it exits 1. A running service
        /// therefore needs both a zero exit code and non-blank output. A null result or any other
        /// exit code yields false.
        /// </summary>
        public override bool IsServiceInstalledAndRunning()
        {
            var result = ProcessHelper.ExecProcess(Logger, ServiceControlExec, $"{ServiceName} status", 120000, false, true);
            if (result?.ExitCode == 0)
            {
                return !String.IsNullOrWhiteSpace(result?.StandardOutput);
            }

            return false;
        }
    }
}

using System.IO;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using NLog;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public class LinuxSystemdHostPlatform : LinuxHostPlatform
    {
        public LinuxSystemdHostPlatform(Logger log) : base(log) { }

        protected override string ServiceStartParams => $"start {ServiceName}";
        protected override string ServiceStopParams => $"stop {ServiceName}";
        protected override string ServiceControlExec => "systemctl";

        public override string ToString()
        {
            return "Linux (systemd)";
        }

        private string ServiceFile => Path.Combine(UnixRootDirectory, "etc", "systemd", "system", ServiceName + ".service");

        /// <summary>The main executable, through the Mono runtime where it is a .NET .exe.</summary>
        private string ExecutableCommand
        {
            get
            {
                var path = GetMainExecutablePath(Logger);
                return path.EndsWith(".exe", System.StringComparison.OrdinalIgnoreCase) && MonoRuntime != null ? "/usr/bin/mono " + EscapeShellArg(path) : path;
            }
        }

        public override ExitCode InstallService(string configFilePath)
        {
            var script = "[Unit]\n" +
                         $"Description={ServiceDisplayName}\n" +
                         "After=network-online.target\n\n" +
                         "[Service]\n" +
                         GetUserLine(Logger, "User=") + "\n" +
                         $"ExecStart={ExecutableCommand} {GetExecParameters(configFilePath)}\n" +
                         "Restart=always\n" +
                         "LimitNOFILE=90000\n\n" +
                         "[Install]\n" +
                         "WantedBy=multi-user.target\n";

            WriteFileAndSetPermissions(ServiceFile, script, UnixFilePermissions.ReadWrite644);

            var execResult = ProcessHelper.ExecProcess(Logger, ServiceControlExec, "daemon-reload", 120000, false, true);
            if (execResult.ExitCode == 0)
                execResult = ProcessHelper.ExecProcess(Logger, ServiceControlExec, $"enable {ServiceName}", 120000, false, true);

            if (execResult.ExitCode == 0)
            {
                Logger.Info("Service installed successfully");
                return ExitCode.Success;
            }

            Logger.Error($"Service failed to install: {execResult.StandardError} (code {execResult.ExitCode})");
            return ExitCode.InstallServiceFailed;
        }

        public override ExitCode UninstallService(bool removeConfigFile, string overideConfigFilePath = null)
        {
            Logger.Info("Removing service " + ServiceName);
            var execResult = ProcessHelper.ExecProcess(Logger, ServiceControlExec, $"disable {ServiceName}", 120000, false, true);
            if (execResult.ExitCode != 0)
            {
                Logger.Error($"Failed removing service: {execResult.StandardError} (code {execResult.ExitCode})");
                return ExitCode.UninstallServiceFailedRemoving;
            }

            File.Delete(ServiceFile);
            ProcessHelper.ExecProcess(Logger, ServiceControlExec, "daemon-reload", 120000, false, true);

            UninstallConfigFile(removeConfigFile, overideConfigFilePath);
            Logger.Info("Service uninstalled successfully");
            return ExitCode.Success;
        }

        public override bool IsServiceInstalledAndRunning()
        {
            var result = ProcessHelper.ExecProcess(Logger, ServiceControlExec, $"is-active {ServiceName}", 120000, false, true);
            return result?.ExitCode == 0;
        }
    }
}

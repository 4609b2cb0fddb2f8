using System;
using System.IO;
using System.Linq;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Helpers;
using Mono.Unix;
using Mono.Unix.Native;
using NLog;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    /// <summary>
    /// Linux support common to its init systems (systemd, SysV, Upstart)
    /// </summary>
    public abstract class LinuxHostPlatform : UnixHostPlatform
    {
        protected LinuxHostPlatform(Logger logger) : base(logger)
        {
        }

        public override AutoUpdatePlatformName AutoupdatePlatformName
            => GetProcessorArchitecture().StartsWith("arm") ? AutoUpdatePlatformName.Linux_armv7l : AutoUpdatePlatformName.Linux_x86_64;

        /// <summary>
        /// The platform for the given init system, or for the one this machine runs when <paramref name="platform"/> is Auto.
        /// </summary>
        public static LinuxHostPlatform GetLinuxPlatform(Logger logger, HostPlatformFactory.HostPlatformType platform)
        {
            if (platform == HostPlatformFactory.HostPlatformType.Auto)
            {
                if (Directory.Exists(Path.Combine(UnixRootDirectory, "run", "systemd", "system")))
                    platform = HostPlatformFactory.HostPlatformType.Systemd;
                else if (File.Exists(Path.Combine(UnixRootDirectory, "sbin", "initctl")))
                    platform = HostPlatformFactory.HostPlatformType.Upstart;
                else
                    platform = HostPlatformFactory.HostPlatformType.SysV;
            }

            switch (platform)
            {
                case HostPlatformFactory.HostPlatformType.Upstart:
                    return new LinuxUpstartHostPlatform(logger);
                case HostPlatformFactory.HostPlatformType.SysV:
                    return new LinuxSysVHostPlatform(logger);
                default:
                    return new LinuxSystemdHostPlatform(logger);
            }
        }

        protected override string GetOsVersion()
        {
            var prettyName = SafeReadAllText(Path.Combine(UnixRootDirectory, "etc", "os-release"))?
                .Split('\n')
                .FirstOrDefault(line => line.StartsWith("PRETTY_NAME="))?
                .Substring("PRETTY_NAME=".Length).Trim('"');
            return prettyName ?? Environment.OSVersion.ToString();
        }

        /// <summary>
        /// EdgeId from the seed and the machine id that the OS keeps for this installation
        /// </summary>
        public override string GenerateEdgeId(string seed)
        {
            var machineId = SafeReadAllText(Path.Combine(UnixRootDirectory, "etc", "machine-id"))
                         ?? SafeReadAllText(Path.Combine(UnixRootDirectory, "var", "lib", "dbus", "machine-id"));
            return (seed + "-" + machineId).ToSHA256();
        }

        protected string GetExecParameters(string configFilePath)
        {
            return "run --config " + EscapeShellArg(Path.GetFullPath(configFilePath));
        }

        /// <summary>
        /// The init system's line that runs the service as the user who installs it (the one behind sudo), or none for root
        /// </summary>
        protected virtual string GetUserLine(Logger log, string prefix)
        {
            var user = Environment.GetEnvironmentVariable("SUDO_USER");
            if (string.IsNullOrWhiteSpace(user))
                user = UnixUserInfo.GetRealUser()?.UserName;

            if (string.IsNullOrWhiteSpace(user) || user == "root")
            {
                log.Warn("Service will run as root");
                return "";
            }

            log.Info("Running service as user " + user);
            return prefix + user;
        }

        public override bool IsAutoUpdatable(Action<string> failureReasonAction)
        {
            return IsApplicationDirectoryWritable(failureReasonAction);
        }

        /// <summary>
        /// Runs the downloaded installer with the config file, its output going to <paramref name="logFile"/>
        /// </summary>
        public override int InstallUpdate(string downloadedUpdateFile, string ixmebexConfigFilePath, string logFile)
        {
            Syscall.chmod(downloadedUpdateFile, (FilePermissions)Models.UnixFilePermissions.Executable770);
            var result = ProcessHelper.ExecProcess(Logger, "/bin/sh",
                $"-c {EscapeShellArg($"INSTALLER_LOG={EscapeShellArg(logFile)} {EscapeShellArg(downloadedUpdateFile)} --config {EscapeShellArg(ixmebexConfigFilePath)} >> {EscapeShellArg(logFile)} 2>&1")}",
                logDetail: true);
            return result.ExitCode;
        }
    }
}

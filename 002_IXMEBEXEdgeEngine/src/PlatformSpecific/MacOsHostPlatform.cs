using System;
using System.IO;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using NLog;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    /// <summary>
    /// macOS support: the service as a launchd daemon
    /// </summary>
    public class MacOsHostPlatform : UnixHostPlatform
    {
        public MacOsHostPlatform(Logger logger) : base(logger)
        {
        }

        public override string ToString() => "macOS";

        public static bool IsMacOs => Environment.OSVersion.Platform == PlatformID.Unix && Directory.Exists("/System/Library/CoreServices");

        public override OsPlatformName OsPlatformName => OsPlatformName.MacOs;
        public override AutoUpdatePlatformName AutoupdatePlatformName => AutoUpdatePlatformName.MacOSX_x86_64;

        protected override string ServiceControlExec => "launchctl";
        protected override string ServiceStartParams => $"load {PlistFile}";
        protected override string ServiceStopParams => $"unload {PlistFile}";

        private string PlistFile => Path.Combine(UnixRootDirectory, "Library", "LaunchDaemons", ServiceName + ".plist");

        protected override string GetOsVersion()
            => ProcessHelper.ExecProcess(null, "sw_vers", "-productVersion").StandardOutput?.Trim() is string version ? "macOS " + version : Environment.OSVersion.ToString();

        public override string GenerateEdgeId(string seed)
            => (seed + "-" + ProcessHelper.ExecProcess(null, "ioreg", "-rd1 -c IOPlatformExpertDevice").StandardOutput
                .RegexReplace("(?s).*\"IOPlatformUUID\" = \"([^\"]+)\".*", "$1").Trim()).ToSHA256();

        public override ExitCode InstallService(string configFilePath)
        {
            var plist = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n" +
                        "<plist version=\"1.0\"><dict>\n" +
                        $"<key>Label</key><string>{ServiceName}</string>\n" +
                        "<key>ProgramArguments</key><array>" +
                        $"<string>{GetMainExecutablePath(Logger)}</string><string>run</string><string>--config</string><string>{Path.GetFullPath(configFilePath)}</string></array>\n" +
                        "<key>RunAtLoad</key><true/><key>KeepAlive</key><true/>\n" +
                        "</dict></plist>\n";
            return WriteFileAndSetPermissions(PlistFile, plist, UnixFilePermissions.ReadWrite644) ? ExitCode.Success : ExitCode.InstallServiceFailed;
        }

        public override bool IsServiceInstalledAndRunning()
            => ProcessHelper.ExecProcess(Logger, ServiceControlExec, $"list {ServiceName}").ExitCode == 0;

        public override ExitCode UninstallService(bool removeConfigFile, string overideConfigFilePath = null)
        {
            File.Delete(PlistFile);
            UninstallConfigFile(removeConfigFile, overideConfigFilePath);
            return ExitCode.Success;
        }

        public override bool IsAutoUpdatable(Action<string> failureReasonAction) => IsApplicationDirectoryWritable(failureReasonAction);

        public override int InstallUpdate(string downloadedUpdateFile, string ixmebexConfigFilePath, string logFile)
            => ProcessHelper.ExecProcess(Logger, "installer", $"-pkg {EscapeShellArg(downloadedUpdateFile)} -target /", logDetail: true).ExitCode;
    }
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Management;
using System.Text.RegularExpressions;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific.Helpers.Windows;
using Microsoft.Win32;
using NLog;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    /// <summary>
    /// Windows support: the service through sc.exe, identity and proxy settings through WMI and the registry
    /// </summary>
    public class WindowsHostPlatform : CommonHostPlatform
    {
        public WindowsHostPlatform(Logger logger) : base(logger)
        {
        }

        public override string ToString() => "Windows";

        public override OsPlatformName OsPlatformName => OsPlatformName.Windows;
        public override AutoUpdatePlatformName AutoupdatePlatformName => AutoUpdatePlatformName.Windows;
        public override string WildcardIp => "+";
        public override string ServiceName => "IXMEBEXPulse";
        public override string ServiceDisplayName => "PRIVILIX IXMEBEX";

        private static string WmiValue(string wmiClass, string property)
        {
            using (var searcher = new ManagementObjectSearcher($"SELECT {property} FROM {wmiClass}"))
                foreach (var item in searcher.Get())
                    return item[property]?.ToString();
            return null;
        }

        public override string GenerateEdgeId(string seed) => (seed + "-" + WmiValue("Win32_ComputerSystemProduct", "UUID")).ToSHA256();

        public override IxmebexHostInfo.EnvironmentInfo GetEnvironmentInfo()
        {
            return new IxmebexHostInfo.EnvironmentInfo
            {
                OS = WmiValue("Win32_OperatingSystem", "Caption") ?? Environment.OSVersion.ToString(),
                Hostname = Environment.MachineName,
                Domain = Environment.UserDomainName,
                User = Environment.UserName,
                DotNetVersion = GetRuntimeVersion(),
                RAM = BytesToMegabyteString(long.TryParse(WmiValue("Win32_ComputerSystem", "TotalPhysicalMemory"), out var ram) ? ram : (long?)null),
                ProcessBitness = Environment.Is64BitProcess ? "64" : "32",
                SystemBitness = Environment.Is64BitOperatingSystem ? "64" : "32"
            };
        }

        public override bool AttachOsShutdownHandler(Action<PlatformTerminating> terminationAction, Action<PlatformPowerStateChanged> suspendAction)
        {
            SystemEvents.SessionEnding += (sender, args) => terminationAction?.Invoke(new PlatformTerminating
            {
                Reason = args.Reason == SessionEndReasons.Logoff ? PlatformTerminationReasons.Logoff : PlatformTerminationReasons.Shutdown
            });
            SystemEvents.PowerModeChanged += (sender, args) =>
            {
                if (args.Mode == PowerModes.Suspend || args.Mode == PowerModes.Resume)
                    suspendAction?.Invoke(new PlatformPowerStateChanged
                    {
                        Mode = args.Mode == PowerModes.Suspend ? PlatformPowerStates.Suspend : PlatformPowerStates.Resume
                    });
            };
            return true;
        }

        private ExitCode ServiceControl(string arguments, int timeout, ExitCode failure)
        {
            var result = ProcessHelper.ExecProcess(Logger, "sc.exe", arguments, timeout, true, true);
            if (result.ExitCode == 0)
                return ExitCode.Success;

            Logger.Error($"sc.exe {arguments} failed: {result.StandardOutput}{result.StandardError} (code {result.ExitCode})");
            return failure;
        }

        public override ExitCode InstallService(string configFilePath)
            => ServiceControl($"create {ServiceName} start= auto DisplayName= \"{ServiceDisplayName}\" binPath= \"\\\"{System.Reflection.Assembly.GetEntryAssembly().Location}\\\" --config \\\"{Path.GetFullPath(configFilePath)}\\\"\"",
                60000, ExitCode.InstallServiceFailed);

        public override bool IsServiceInstalledAndRunning()
            => ProcessHelper.ExecProcess(Logger, "sc.exe", $"query {ServiceName}").StandardOutput?.Contains("RUNNING") == true;

        public override ExitCode StartService(int processTimeout = 60000) => ServiceControl($"start {ServiceName}", processTimeout, ExitCode.StartServiceFailed);

        public override ExitCode StopService(int processTimeout = 120000) => ServiceControl($"stop {ServiceName}", processTimeout, ExitCode.StopServiceFailed);

        public override ExitCode RestartService(int processTimeout = 120000)
        {
            StopService(processTimeout);
            return StartService(processTimeout);
        }

        public override ExitCode UninstallService(bool removeConfigFile, string overideConfigFilePath = null)
        {
            var result = ServiceControl($"delete {ServiceName}", 120000, ExitCode.UninstallServiceFailedRemoving);
            if (result == ExitCode.Success)
                UninstallConfigFile(removeConfigFile, overideConfigFilePath);
            return result;
        }

        public override int InstallHpJamC(string installFile, string logFile)
            => ProcessHelper.ExecProcess(Logger, "msiexec.exe", $"/i \"{installFile}\" /qn /l*v \"{logFile}\"", logDetail: true).ExitCode;

        public override HpJamcInstallStatus DetectInstalledHpJamC()
            => WindowsRegistryHelper.GetRegistryKeyBySubkeySearch(Logger, @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "JAM", RegistryView.Registry64)?.GetEnumerator().MoveNext() == true
                ? HpJamcInstallStatus.Installed : HpJamcInstallStatus.NotInstalled;

        public override int UninstallHpJamC() => throw new NotImplementedException("HP's JAMc uninstall is done through its own installer.");

        /// <summary>The entries under the uninstall key of both registry views whose display name names a managed software type as a word; Type is that type.</summary>
        public override IEnumerable<ManagedSoftware> GetAllInstalledManagedSoftware()
        {
            var types = new[] { ManagedSoftwareTypes.OnsiteJava, ManagedSoftwareTypes.Onsite, ManagedSoftwareTypes.PELRARIO, ManagedSoftwareTypes.ICE, ManagedSoftwareTypes.HPJAM };
            var software = new List<ManagedSoftware>();
            foreach (var view in new[] { RegistryView.Registry64, RegistryView.Registry32 })
                using (var uninstall = WindowsRegistryHelper.GetRegistryKey(Logger, @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", view))
                    foreach (var name in uninstall?.GetSubKeyNames() ?? new string[0])
                        using (var entry = uninstall.OpenSubKey(name))
                            if (entry?.GetValue("DisplayName") is string displayName && types.FirstOrDefault(type => Regex.IsMatch(displayName, $@"\b{Regex.Escape(type)}\b", RegexOptions.IgnoreCase)) is string type)
                                software.Add(new ManagedSoftware { Name = displayName, Version = entry.GetValue("DisplayVersion") as string, UninstallString = entry.GetValue("UninstallString") as string, Type = type });

            // where the two views are one (a 32-bit system, or Mono), an entry is listed once
            return software.GroupBy(x => new { x.Name, x.Version, x.UninstallString }).Select(x => x.First()).ToList();
        }

        /// <summary>Runs the uninstall command line ("program" or "\"program\"", then its arguments) and waits for it; exit code 3010 (uninstalled) asks for a reboot.</summary>
        public override UninstallProcessResult UninstallManagedSoftware(string uninstallString)
        {
            var commandLine = Regex.Match(uninstallString, @"^\s*(?:""(?<command>[^""]*)""|(?<command>\S+))\s*(?<arguments>.*)$");
            var result = ProcessHelper.ExecProcess(Logger, commandLine.Groups["command"].Value, commandLine.Groups["arguments"].Value, logDetail: true);
            if (result.ExitCode == 3010)
                Logger.Warn($"{uninstallString} asks for a reboot to complete the uninstall (exit code 3010)");
            return new UninstallProcessResult { ProcessExitCode = result.ExitCode, ProcessOutput = result.StandardOutput, ProcessErrorOutput = result.StandardError };
        }

        public override bool IsAutoUpdatable(Action<string> failureReasonAction) => true;

        public override int InstallUpdate(string downloadedUpdateFile, string ixmebexConfigFilePath, string logFile)
            => ProcessHelper.ExecProcess(Logger, "msiexec.exe", $"/i \"{downloadedUpdateFile}\" /qn CONFIGFILE=\"{ixmebexConfigFilePath}\" /l*v \"{logFile}\"", logDetail: true).ExitCode;

        public override IEnumerable<RuntimePath> GetPreferredLogFilePaths(string configFilePath)
        {
            var programData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            yield return new RuntimePath(new[] { programData }, new[] { "PRIVILIX IXMEBEX", "logs" });
            yield return new RuntimePath(new[] { Path.GetTempPath() }, new[] { "privilix-ixmebex-logs" });
        }

        public override IEnumerable<RuntimeFilePath> GetPreferredConfigFilePaths()
        {
            foreach (var path in base.GetPreferredConfigFilePaths())
                yield return path;

            var programData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            yield return new RuntimeFilePath(new[] { programData }, new[] { "PRIVILIX IXMEBEX" }, ConfigFilename);
        }
    }
}

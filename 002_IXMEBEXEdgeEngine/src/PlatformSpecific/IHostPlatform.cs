using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Models;
using NetTools;
using System;
using System.Collections.Generic;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public interface IHostPlatform
    {
        OsPlatformName OsPlatformName { get; }

        AutoUpdatePlatformName AutoupdatePlatformName { get; }

        string GenerateEdgeId(string seed);

        string GetHardwareSerial();

        string GetSeed();

        IxmebexHostInfo.EnvironmentInfo GetEnvironmentInfo();

        IxmebexNetworkInfo GetNetworkInfo(IEnumerable<IPAddressRange> overrideLocalEndpoints = null);

        IEnumerable<ManagedSoftware> GetAllInstalledManagedSoftware();

        bool AttachNetworkChangeHandler(Action changed);

        bool AttachOsShutdownHandler(Action<PlatformTerminating> terminationAction, Action<PlatformPowerStateChanged> suspendAction);

        string WildcardIp { get; }

        string ServiceName { get; }

        string ServiceDisplayName { get; }

        ExitCode InstallService(string configFilePath);

        bool IsServiceInstalledAndRunning();

        ExitCode StartService(int processTimeout = 60000);

        ExitCode StopService(int processTimeout = 120000);

        ExitCode RestartService(int processTimeout = 120000);

        ExitCode UninstallService(bool removeConfigFile, string overideConfigFilePath = null);

        int InstallHpJamC(string installFile, string logFile);

        HpJamcInstallStatus DetectInstalledHpJamC();

        int UninstallHpJamC();

        UninstallProcessResult UninstallManagedSoftware(string uninstallString);

        bool IsAutoUpdatable(Action<string> failureReasonAction);

        int InstallUpdate(string downloadedUpdateFile, string ixmebexConfigFilePath, string logFile);

        IEnumerable<RuntimeFilePath> GetPreferredConfigFilePaths();

        IEnumerable<RuntimePath> GetPreferredLogFilePaths(string configFilePath);

        IceProxyConfig ReadIceProxyConfig(string key);
    }
}

/*
 * Abstract base for Unix hosts that reports environment details, starts and stops the service
 * through a control command chosen by each subclass, and turns termination signals into
 * termination callbacks. Subclasses supply the OS version, the control executable and its start
 * and stop parameters, and may override memory and run-level lookup. Signal watching runs on a
 * long-running background task that loops for the life of the process. Config and log locations
 * are yielded lazily in preference order: base-class entries or the config file's own folder
 * first, then the user's home, then system directories.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using Mono.Unix;
using Mono.Unix.Native;
using NLog;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    /// <summary>
    /// Platform support for Unix based operating systems (for now it is Linux, macOS, AIX)
    /// </summary>
    public abstract class UnixHostPlatform : CommonHostPlatform
    {
        /// <summary>
        /// On Unix this is "/", used as the first segment of every system-wide path built below.
        /// </summary>
        public static readonly string UnixRootDirectory = Path.DirectorySeparatorChar.ToString();

        protected UnixHostPlatform(Logger logger) : base(logger)
        {
        }

        public override OsPlatformName OsPlatformName => OsPlatformName.Unix;
        public override AutoUpdatePlatformName AutoupdatePlatformName => null;

        /// <summary>
        /// Runs "uname -m" with a 120000 ms timeout and returns its trimmed output, such as
        /// "x86_64". A nonzero exit, blank output or any exception falls back to "64" or "32" from
        /// the OS bitness, so callers may get either form.
        /// </summary>
        public static string GetProcessorArchitecture()
        {
            // Get machine's architecture, don't have to set the other output on this function
            // to anything because it is out scope and we don't need anymore logs
            try
            {
                const string uname = @"uname"; //Unix Name is a command that prints system inforamtion
                var execResult = ProcessHelper.ExecProcess(null, uname, "-m", timeout: 2 * 60 * 1000);

                if (execResult.ExitCode == 0 && !String.IsNullOrWhiteSpace(execResult.StandardOutput))
                {
                    return execResult.StandardOutput.Trim();
                }
            }
            catch
            {
            }

            return Environment.Is64BitOperatingSystem ? "64" : "32";
        }

        protected abstract string GetOsVersion();

        /// <summary>
        /// Reads Mono's "Total Physical Memory" counter; GetEnvironmentInfo passes the raw value to
        /// BytesToMegabyteString.
        /// </summary>
        protected virtual long GetTotalMemory()
        {
            PerformanceCounter pc = new PerformanceCounter("Mono Memory", "Total Physical Memory");
            return pc.RawValue;
        }

        /// <summary>
        /// Returns the trimmed file contents, or null on any failure such as a missing or
        /// unreadable file, so callers must handle null.
        /// </summary>
        protected static string SafeReadAllText(string path)
        {
            try { return File.ReadAllText(path).Trim(); }
            catch { return null; }
        }

        /// <summary>
        /// Each field is computed on every call, so this runs uname and reads the memory counter
        /// each time.
        /// </summary>
        public override IxmebexHostInfo.EnvironmentInfo GetEnvironmentInfo()
        {
            return new IxmebexHostInfo.EnvironmentInfo
            {
                OS = GetOsVersion(),
                Hostname = Environment.MachineName,
                Domain = Environment.UserDomainName,
                User = Environment.UserName,
                DotNetVersion = GetRuntimeVersion(),
                RAM = BytesToMegabyteString(GetTotalMemory()),
                ProcessBitness = Environment.Is64BitProcess ? "64" : "32",
                SystemBitness = GetProcessorArchitecture()
            };
        }

        public override string WildcardIp => "0.0.0.0";
        public override string ServiceName => "dcapulse";
        public override string ServiceDisplayName => "PRIVILIX IXMEBEX";
        protected abstract string ServiceControlExec { get; }
        protected abstract string ServiceStartParams { get; }
        protected abstract string ServiceStopParams { get; }

        /// <summary>
        /// Success is judged only by a zero exit code from the control command; otherwise standard
        /// error and the code are logged. The default timeout is 60000 ms, half the 120000 ms used
        /// for stopping.
        /// </summary>
        public override ExitCode StartService(int processTimeout = 60000)
        {
            Logger.Info("Starting service...");

            var execResult = ProcessHelper.ExecProcess(Logger, ServiceControlExec, ServiceStartParams, processTimeout);
            if (execResult.ExitCode == 0)
            {
                Logger.Info("Service started");
                return ExitCode.Success;
            }
            else
            {
                Logger.Error($"Service failed to start: {execResult.StandardError} (code {execResult.ExitCode})");
                return ExitCode.StartServiceFailed;
            }
        }

        /// <summary>
        /// Mirrors StartService but passes ServiceStopParams and reports StopServiceFailed on a
        /// nonzero exit.
        /// </summary>
        public override ExitCode StopService(int processTimeout = 2 * 60 * 1000)
        {
            Logger.Info($"Stopping service {ServiceName}");

            var execResult = ProcessHelper.ExecProcess(Logger, ServiceControlExec, ServiceStopParams, processTimeout);
            if (execResult.ExitCode == 0)
            {
                Logger.Info("Service stopped");
                return ExitCode.Success;
            }
            else
            {
                Logger.Error($"Service failed to stop: {execResult.StandardError} (code {execResult.ExitCode})");
                return ExitCode.StopServiceFailed;
            }
        }

        public override ExitCode RestartService(int processTimeout = 2 * 60 * 1000)
        {
            throw new NotImplementedException("Restarting service is not implemented on this platform");
        }

        /// <summary>
        /// Returns false at once without waiting for the watcher task to start. The loop never
        /// ends, so the task lives until the process exits.
        /// </summary>
        public override bool AttachOsShutdownHandler(Action<PlatformTerminating> terminationAction, Action<PlatformPowerStateChanged> suspendAction)
        {
            System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                while (true)
                {
                    // A fresh set of SIGTERM, SIGINT and SIGHUP watchers is created on every pass
                    // of the loop.
                    UnixSignal[] signals = {
                    new UnixSignal(Signum.SIGTERM),
                    new UnixSignal(Signum.SIGINT),
                    new UnixSignal(Signum.SIGHUP)
                };

                    // Blocking call to wait for any of the signals specified
                    int index = UnixSignal.WaitAny(signals);

                    // An index outside the array is logged and ignored, and the loop goes back to
                    // waiting.
                    if (index < 0 || index >= signals.Length)
                    {
                        Logger.Warn($"Could not understand received signal (index {index}), not doing anything");
                        continue;
                    }

                    Signum signum = signals[index].Signum;
                    // The run level takes priority over the signal: 0 maps to Shutdown and 6 to
                    // Reboot. For example, SIGTERM at run level 6 reports Reboot, while SIGTERM
                    // with a null run level reports SIGTERM.
                    int? runLevel = GetRunLevel();
                    PlatformTerminationReasons terminationReason = PlatformTerminationReasons.Unknown;

                    if (runLevel.HasValue)
                    {
                        switch (runLevel.Value)
                        {
                            case 0:
                                terminationReason = PlatformTerminationReasons.Shutdown;
                                break;
                            case 6:
                                terminationReason = PlatformTerminationReasons.Reboot;
                                break;
                        }
                    }

                    // Reached when the run level is null or is neither 0 nor 6, so the reason
                    // comes from the signal itself.
                    if (terminationReason == PlatformTerminationReasons.Unknown)
                    {
                        switch (signum)
                        {
                            case Signum.SIGINT:
                                terminationReason = PlatformTerminationReasons.SIGINT;
                                break;

                            case Signum.SIGTERM:
                                terminationReason = PlatformTerminationReasons.SIGTERM;
                                break;

                            case Signum.SIGHUP:
                                terminationReason = PlatformTerminationReasons.SIGHUP;
                                break;
                        }
                    }

                    Logger.Warn($"Program terminating (signal: {signum}, runlevel: {runLevel}, reason: {terminationReason})");
                    // The callback runs on the background task's thread and can fire repeatedly,
                    // once per received signal; a null callback is skipped but the signal is still
                    // logged.
                    terminationAction?.Invoke(new PlatformTerminating { Reason = terminationReason });
                }
            }, TaskCreationOptions.LongRunning);

            return false;
        }

        /// <summary>
        /// The base returns null, so unless a subclass overrides this, the reason always comes from
        /// the signal.
        /// </summary>
        protected virtual int? GetRunLevel()
        {
            // Using syscall getrunlevel() throws DllNotFoundException.
            // Maybe there is a generic solution but we cannot test any other platforms.

            return null;
        }

        /// <summary>
        /// Wraps the argument in double quotes and puts a backslash before each embedded double
        /// quote; for example, say "hi" becomes "say \"hi\"". No other characters are changed.
        /// </summary>
        public static string EscapeShellArg(string arg)
        {
            return @"""" + arg.Replace(@"""", @"\""") + @"""";
        }

        /// <summary>
        /// Get path to main executable whether it is packaged as exe or dll
        /// </summary>
        /// <param name="log">Logger</param>
        /// <returns>Path</returns>
        /// <exception cref="Exception">If not able to figure out the path</exception>
        public static string GetMainExecutablePath(Logger log)
        {
            // The checks run in order, and the first existing file wins: a versioned-folder
            // parent, then "ecidca" beside the assembly, then the assembly file itself. If none
            // exists, FileNotFoundException is thrown.
            var entryAssembly = System.Reflection.Assembly.GetEntryAssembly();
            if (entryAssembly == null) throw new Exception("Entry assembly is null");

            var entryAssemblyVersion = entryAssembly.GetName().Version;
            var directory = Path.GetDirectoryName(entryAssembly.Location);
            if (directory == null) throw new DirectoryNotFoundException("Unable to determine directory of main executable (Assembly.Location = " + entryAssembly.Location + ")");

            // Matches layouts where the assembly sits in a folder named after its version, for
            // example /opt/app/1.2.3.4. In that case "ecidca" and then "dcapulse" are looked for
            // in /opt/app.
            if (directory.EndsWith(string.Format(@"/{0}", entryAssemblyVersion)))
            {
                var parent = Path.GetDirectoryName(directory);
                if (parent != null)
                {
                    var withExtensionIfRequired = new[] { "ecidca", "dcapulse" };
                    foreach (var file in withExtensionIfRequired)
                    {
                        var pathOut = Path.Combine(parent, file);
                        if (File.Exists(pathOut))
                        {
                            log.Info("Found main executable as " + pathOut);
                            return pathOut;
                        }
                    }
                }
            }

            // Reached when the folder is not versioned or its parent held neither name.
            var path = Path.Combine(directory, "ecidca");
            if (File.Exists(path))
            {
                log.Info("Found main executable as " + path);
                return path;
            }

            if (File.Exists(entryAssembly.Location))
            {
                log.Info("Found main executable as " + entryAssembly.Location);
                return entryAssembly.Location;
            }

            throw new FileNotFoundException("Unable to determine main executable path");
        }

        /// <summary>
        /// Proves writability by creating and then deleting an empty "update.test" in the entry
        /// assembly's folder. Any exception during that step is passed to the callback as a reason
        /// and yields false.
        /// </summary>
        protected bool IsApplicationDirectoryWritable(Action<string> failureReasonAction)
        {
            var applicationDirectory = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)?.TrimEnd(Path.DirectorySeparatorChar);

            try
            {
                var path = Path.Combine(applicationDirectory, "update.test");
                File.WriteAllText(path, string.Empty);
                File.Delete(path);
            }
            catch (Exception e)
            {
                failureReasonAction?.Invoke("Cannot write to application directory (" + applicationDirectory + "): " + e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// The content is written first, then the mode is set with chmod. An exception from the
        /// write propagates instead of returning false. The cast relies on UnixFilePermissions and
        /// FilePermissions sharing numeric values.
        /// </summary>
        protected bool WriteFileAndSetPermissions(string filePath, string fileContents, UnixFilePermissions filePermissions)
        {
            Logger.Info("Writing " + filePath);
            File.WriteAllText(filePath, fileContents);

            var unixResponse = Syscall.chmod(filePath, (FilePermissions)filePermissions);
            
            // chmod returns 0 on success. Any other return is logged with the path, and the file
            // is left in place with whatever mode it got.
            if (unixResponse != 0)
            {
                Logger.Error($"Failed to make service file executable with exit code {unixResponse}. Path({filePath})");
                return false;
            }

            return true;
        }

        public override int InstallHpJamC(string installFile, string logFile)
        {
            throw new NotImplementedException("HP's JAMc cannot be installed on this machine, Unix operating systems are not supported.");
        }

        /// <summary>
        /// Always reports NotInstalled, so callers can check this before calling the install and
        /// uninstall methods, which throw here.
        /// </summary>
        public override HpJamcInstallStatus DetectInstalledHpJamC()
        {
            return HpJamcInstallStatus.NotInstalled;
        }

        public override int UninstallHpJamC()
        {
            throw new NotImplementedException("HP's JAMc cannot be installed on this machine therefore we cannot uninstall, Unix operating systems are not supported.");
        }

        /// <summary>
        /// Yields the base-class candidates first, then entries under the user's home, then entries
        /// under /etc. The dcapulse.config entries are the only ones marked with
        /// SetAllowCreate(false).
        /// </summary>
        public override IEnumerable<RuntimeFilePath> GetPreferredConfigFilePaths()
        {
            foreach (var rfp in base.GetPreferredConfigFilePaths())
            {
                yield return rfp;
            }

            // The home folder is resolved once, when enumeration reaches this point, and reused
            // for every home-based entry.
            string home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            yield return new RuntimeFilePath(new[] { home }, new[] { ".privilix-ixmebex" }, "ixmebex.config");

            yield return new RuntimeFilePath(new[] { home }, new[] { ".privilix-ixmebex" }, "ixmebex.config");
            yield return new RuntimeFilePath(new[] { home, ".ixmebex-pulse" }, "ixmebex.config");
            yield return new RuntimeFilePath(new[] { home, ".ixmebex-pulse" }, "dcapulse.config").SetAllowCreate(false);

            // These /etc entries mirror the home-based ones with the same file names, but rooted
            // at /etc.
            yield return new RuntimeFilePath(new[] { UnixRootDirectory, "etc" }, new[] { "privilix-ixmebex" }, "ixmebex.config");
            yield return new RuntimeFilePath(new[] { UnixRootDirectory, "etc", "ixmebex-pulse" }, "ixmebex.config");
            yield return new RuntimeFilePath(new[] { UnixRootDirectory, "etc", "ixmebex-pulse" }, "dcapulse.config").SetAllowCreate(false);
        }

        /// <summary>
        /// Prefers a "logs" subfolder beside the config file, then the home folders, then /var/log,
        /// and finally /tmp as the last resort.
        /// </summary>
        public override IEnumerable<RuntimePath> GetPreferredLogFilePaths(string configFilePath)
        {
            // A null or blank config path, or one with no directory part, skips straight to the
            // fixed locations.
            if (!string.IsNullOrWhiteSpace(configFilePath))
            {
                var configPath = Path.GetDirectoryName(configFilePath);
                if (!string.IsNullOrWhiteSpace(configPath))
                {
                    // If config path is inside /etc, /boot or /library then ignore this path as we don't us it for logs
                    if (!configPath.StartsWith(Path.Combine(UnixRootDirectory, "etc"), StringComparison.InvariantCultureIgnoreCase) &&
                        !configPath.StartsWith(Path.Combine(UnixRootDirectory, "boot"), StringComparison.InvariantCultureIgnoreCase) &&
                        !configPath.StartsWith(Path.Combine(UnixRootDirectory, "library"), StringComparison.InvariantCultureIgnoreCase))
                    {
                        yield return new RuntimePath(new[] { configPath }, new[] { "logs" });
                    }
                }
            }

            string home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            yield return new RuntimePath(new[] { home, ".privilix-ixmebex" }, new[] { "logs" });

            yield return new RuntimePath(new[] { home, ".ixmebex-pulse" }, new[] { "logs" });

            // These two entries pass an empty second list, unlike the entry after them, which
            // passes "privilix-ixmebex" under /var/log.
            yield return new RuntimePath(new[] { UnixRootDirectory, "var", "log", "privilix-ixmebex" }, Enumerable.Empty<string>());
            yield return new RuntimePath(new[] { UnixRootDirectory, "var", "log", "ixmebex-pulse" }, Enumerable.Empty<string>());
            yield return new RuntimePath(new[] { UnixRootDirectory, "var", "log" }, new[] { "privilix-ixmebex" });

            // The /tmp entries come last in the order, after all the home and /var/log candidates.
            yield return new RuntimePath(new[] { UnixRootDirectory, "tmp" }, new[] { "privilix-ixmebex-logs" });
            yield return new RuntimePath(new[] { UnixRootDirectory, "tmp", "ixmebex-pulse-logs" }, Enumerable.Empty<string>());
        }
    }
}

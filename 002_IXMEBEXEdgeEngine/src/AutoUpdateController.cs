/*
 * Checks a remote JSON manifest at random intervals for a newer build of the running entry
 * assembly, and if one applies, downloads it and hands it to the host platform's installer.
 * StartInternal runs a background loop around CheckAndInstallUpdate. That method fetches and picks
 * a version through CheckForUpdate, ParseLatestAvailableVersion and CheckVersionStatus, then gates
 * on IsAutoUpdatePossible and the attempt history kept in the config file. It next waits out any
 * running setup, records the attempt, publishes an ExpectedShutdownReason on the bus and runs
 * InstallUpdate under UpdateLaunchTimeout. After a launch the loop waits for the process to exit;
 * otherwise it sleeps 60 to 89 minutes and checks again.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using static IXMEBEX.Edge.Engine.Configuration.HjsonConfig;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NLog;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine
{
    public class AutoUpdateController : BaseController
    {
        #region constructors
        /// <summary>
        /// CurrentVersion comes from the entry assembly's name; the null-conditional chain leaves
        /// it null when there is no entry assembly.
        /// </summary>
        public AutoUpdateController(ApplicationExitingToken token, IIxmebexConfig ixmebexConfig, IIxmebexConfigFile ixmebexConfigFile, IHostPlatform hostPlatform, HttpClientWrapper httpClient, MessageBus bus)
            : base(token, bus)
        {
            IxmebexConfig = ixmebexConfig;
            IxmebexConfigFile = ixmebexConfigFile;
            HostPlatform = hostPlatform;
            HttpClient = httpClient;

            CurrentVersion = System.Reflection.Assembly.GetEntryAssembly()?.GetName()?.Version;
            AutoUpdatePlatformName = hostPlatform.AutoupdatePlatformName;
        }

        #endregion
        #region properties
        /// <summary>
        /// Static so that the static ParseUpdateJson can log; it uses the same "AutoUpdate" name as
        /// the instance LoggerName.
        /// </summary>
        public static Logger StaticLogger = LogManager.GetLogger("AutoUpdate");
        public override string LoggerName { get { return "AutoUpdate"; } }

        protected IIxmebexConfig IxmebexConfig { get; }
        protected IIxmebexConfigFile IxmebexConfigFile { get; }

        protected string IxmebexConfigPath => IxmebexConfigFile.Filepath;

        protected Version CurrentVersion { get; }
        protected AutoUpdatePlatformName AutoUpdatePlatformName { get; }
        protected IHostPlatform HostPlatform { get; }
        protected HttpClientWrapper HttpClient { get; }

        /// <summary>
        /// A version that appears this many times or more in the recorded attempt list is not
        /// installed again unless skipValidation is set.
        /// </summary>
        protected int MaxInstallAttempts { get; } = 2;
        /// <summary>
        /// AddInstallAttempt trims the recorded list so that it holds at most this many entries,
        /// counting the one being added.
        /// </summary>
        protected int MaxInstallAttemptsListLimit { get; } = 10;

        /// <summary>
        /// Used three ways: as the timeout on InstallUpdate, as the expiry of the published
        /// ExpectedShutdownReason, and as how long the loop waits for exit after a launch.
        /// </summary>
        protected TimeSpan UpdateLaunchTimeout { get; } = 2.Minutes();
        #endregion

        protected TimeSpan GetNextInterval()
        {
            // Random.Next excludes its upper bound, so the delay is a whole number of minutes from
            // 60 to 89.
            return _random.Next(60, 90).Minutes();
        }

        /// <summary>
        /// Returns an already completed task; the update loop runs in the background under RunTask.
        /// If IsAutoUpdatePossible is false at start, the loop never runs.
        /// </summary>
        protected override Task StartInternal()
        {
            RunTask("AutoUpdate", async () =>
            {
                if (!IsAutoUpdatePossible())
                    return;

                while (!ApplicationExiting.IsCancellationRequested)
                {
                    try
                    {
                        var installTask = CheckAndInstallUpdate();
                        // Waits for whichever comes first, the install check finishing or
                        // application exit.
                        await AsyncWaiterExtensions.Or(installTask, ApplicationExiting).WaitAsync().ConfigureAwait(false);

                        // IsCompleted is tested before Result, so reading Result here never
                        // blocks.
                        if (!ApplicationExiting.IsCancellationRequested && installTask.IsCompleted && installTask.Result)
                        {
                            // A successful launch is expected to end this process, so this waits
                            // up to UpdateLaunchTimeout for the exit signal.
                            await AsyncWaiterExtensions.Or(ApplicationExiting, UpdateLaunchTimeout).WaitAsync().ConfigureAwait(false);

                            if (ApplicationExiting.IsCancellationRequested)
                            {
                                Logger.Warn("Update has initiated shutdown");
                                return;
                            }
                            else
                            {
                                Logger.Error($"Update failed to shutdown process after {UpdateLaunchTimeout}. Please check update log file for problems.");
                                await Bus.Publish<ExpectedShutdownReason>(null).ConfigureAwait(false);
                            }
                        }

                        installTask = null;
                    }
                    catch (OperationCanceledException)
                    {
                    }
                    catch (AggregateException ex) when (ex.InnerException is OperationCanceledException)
                    {
                    }
                    catch (AggregateException ex)
                    {
                        // Cancellations are ignored silently; other failures unwrap to the base
                        // exception and include the full stack only when debug logging is on.
                        var baseException = ex.GetBaseException();
                        Logger.Error(Logger.IsDebugEnabled ? $"AutoUpdate check failed: {baseException}" : "AutoUpdate check failed: " + baseException.Message);
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(Logger.IsDebugEnabled ? $"AutoUpdate check failed: {ex}" : "AutoUpdate check failed: " + ex.Message);
                    }

                    // Leaves before logging or sleeping when shutdown began during the check.
                    if (ApplicationExiting.IsCancellationRequested) break;

                    // wait a bit before checking again
                    var nextInterval = GetNextInterval();
                    Logger.Info($"Next update check in {nextInterval}");
                    // The sleep ends early if the application starts exiting.
                    await AsyncWaiterExtensions.Or(ApplicationExiting, nextInterval).WaitAsync().ConfigureAwait(false);
                }
            });
            return Task.FromResult(true);
        }

        /// <summary>
        /// A null or whitespace config value falls back to the default URL. An invalid URL throws
        /// when read, which happens inside CheckForUpdate's try block, so it is logged there.
        /// </summary>
        protected Uri AutoUpdateUrl => new Uri(IxmebexConfig.AutoUpdateUrl.DefaultIfNullOrWhitespace(DefaultIxmebexConfig.AutoUpdateUrl));
        /// <summary>
        /// The highest release channel accepted; ParseLatestAvailableVersion keeps only channels
        /// that compare less than or equal to it.
        /// </summary>
        protected ReleaseChannel ReleaseChannel => IxmebexConfig.AutoUpdateReleaseChannel ?? DefaultIxmebexConfig.AutoUpdateReleaseChannel;
        /// <summary>
        /// Shared by all instances and used only by GetNextInterval.
        /// </summary>
        private static readonly Random _random = new Random();

        public bool IsAutoUpdatePossible()
        {
            // The build type checks run unless the flag is exactly true; a null setting counts as
            // off.
            if (IxmebexConfig.AutoUpdateCheckBuildNumberOnly != true)
            {
                // if we are not only checking the build number, it means we're comparing release strictly with release.
                // strictly compare means that a local build or non-release version won't get updated.
                switch (CurrentVersion.GetBuildType())
                {
                    case BuildType.LocalDev:
                        Logger.Warn($"AutoUpdate disabled for local development build ({CurrentVersion})");
                        return false;
                    case BuildType.NonRelease:
                        Logger.Warn($"AutoUpdate disabled for non-release build ({CurrentVersion})");
                        return false;
                }
            }

            // The host platform decides last, and reports any reason it refuses through the
            // callback so that the reason is logged.
            return HostPlatform.IsAutoUpdatable(reason =>
            {
                Logger.Warn($"AutoUpdate disabled: {reason}");
            });
        }

        public bool HaveInstallAttempsExceeded(Version version)
        {
            var installedVersions = SplitVersionList(IxmebexConfigFile.AutoUpdateInstalledVersions);
            var versionString = version.ToString();
            var num = installedVersions.Count(x => x == versionString);
            if (num >= MaxInstallAttempts)
            {
                Logger.Warn($"Auto-upgrade to version {version} has already been attempted {num} time(s), not trying again. Modify {nameof(IIxmebexConfigFile.AutoUpdateInstalledVersions)} to override this.");
                return true;
            }
            // The warning is logged even when the count is zero.
            Logger.Warn($"Auto-upgrade to version {version} has already been attempted {num} time(s).");
            return false;
        }

        public async Task AddInstallAttempt(Version version)
        {
            if (!IxmebexConfigFile.IsWritable())
            {
                Logger.Warn("Config file is not writable, so cannot record this installation attempt");
                return;
            }

            // write file attempt into config file so that we don't cycle
            try
            {
                // Keeps only the newest entries so that the list never grows past the limit. With
                // a limit of 10 and 12 entries, it skips max(12 - 9, 0) = 3, keeps 9 and appends
                // 1, giving 10. With 4 entries, it skips 0 and gives 5.
                var newVersions = SplitVersionList(IxmebexConfigFile.AutoUpdateInstalledVersions)
                    .Skip(Math.Max((SplitVersionList(IxmebexConfigFile.AutoUpdateInstalledVersions).Count() - (MaxInstallAttemptsListLimit - 1)), 0))
                    .Concat(new[] { version.ToString() });

                // The list is always written back comma-joined, whatever separators the stored
                // value used.
                await IxmebexConfigFile.Modify(c => c.AutoUpdateInstalledVersions = newVersions.Join(",")).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                var baseException = ex.GetBaseException();
                Logger.Error(Logger.IsDebugEnabled ? $"Failed to record an install attempt to the config file. {baseException}" : "Failed to record an install attempt to the config file. " + baseException.Message);
            }
        }

        private static IEnumerable<string> SplitVersionList(string versions)
        {
            if (string.IsNullOrWhiteSpace(versions))
                return Enumerable.Empty<string>();

            return Regex.Split(versions, @"[\s,;]+").Where(x => !string.IsNullOrWhiteSpace(x)).ToList();
        }

        /// <summary>
        /// Returns true only when InstallUpdate reports a launch. skipValidation bypasses the
        /// possibility check and the attempt limit, but a null result from CheckForUpdate still
        /// ends the call.
        /// </summary>
        public async Task<bool> CheckAndInstallUpdate(bool skipValidation = false)
        {
            // check for updates
            var avail = await CheckForUpdate().ConfigureAwait(false);
            if (avail == null) return false;

            if (!IsAutoUpdatePossible())
            {
                if (!skipValidation)
                {
                    Logger.Debug("Not installing because auto update is not possible at this time.");
                    return false;
                }
                Logger.Warn("Continuing anyway, since skipValidation was specified");
            }

            // has this version been tried already?
            if (HaveInstallAttempsExceeded(avail.Version))
            {
                if (!skipValidation)
                {
                    Logger.Debug("Not installing because install attempts have been exceeded.");
                    return false;
                }
                Logger.Warn("Continuing anyway, since skipValidation was specified");
            }

            // Runs in this order: wait out any running setup, then record the attempt, then
            // announce the shutdown, then install. The recording comes before the install, so an
            // attempt is counted even if the install then fails.
            await WaitForSetupMutex().ConfigureAwait(false);
            await AddInstallAttempt(avail.Version).ConfigureAwait(false);

            // don't let the rest of the system start up while we are waiting for the installer
            var reason = new ExpectedShutdownReason($"Update to {avail.Version}", UpdateLaunchTimeout);
            Logger.Debug($"Publishing {nameof(ExpectedShutdownReason)}: {reason.Reason} (expires {reason.Expiry})");
            await Bus.Publish(reason).ConfigureAwait(false);

            try
            {
                // Any exception from the install or its timeout wrapper is logged and becomes
                // false.
                return await InstallUpdate(avail).WithTimeout(UpdateLaunchTimeout).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Logger.Error($"Failed to update to version {avail.Version}: {ex.GetMessages()}");
                Logger.Debug(ex);

                return false;
            }
        }

        /// <summary>
        /// Returns a version only when the comparison says ShouldInstall. Every failure, including
        /// network, JSON and URL errors, is logged and gives null.
        /// </summary>
        public async Task<AvailableVersion> CheckForUpdate()
        {
            try
            {
                Logger.Info("Checking for updates");

                var updatesJson = await HttpClient.GetStringAsync(AutoUpdateUrl).ConfigureAwait(false);
                // The host platform's autoupdate name serves as the architecture key inside each
                // channel entry of the manifest.
                var avail = ParseLatestAvailableVersion(updatesJson, AutoUpdateUrl, ReleaseChannel, AutoUpdatePlatformName.Value);

                if (avail == null)
                {
                    Logger.Info("No available versions found that apply to current release channel.");
                    return null;
                }

                if (IxmebexConfig.AutoUpdateCheckBuildNumberOnly == true)
                {
                    Logger.Warn($"{nameof(IIxmebexConfig.AutoUpdateCheckBuildNumberOnly)} is on: only considering last segment of version number!");
                }

                var result = CheckVersionStatus(CurrentVersion, avail, IxmebexConfig);
                switch (result)
                {
                    case CheckVersionResult.ShouldInstall:
                        Logger.Info($"Update found. Current version is {CurrentVersion} but latest is {avail.Version} {avail.ReleaseChannel}");
                        return avail;

                    case CheckVersionResult.NonReleaseBuild:
                        Logger.Info($"Latest version ({avail.Version} {avail.ReleaseChannel}) appears to be non-release build: not updating.");
                        break;

                    case CheckVersionResult.UpToDate:
                        Logger.Info($"Current version ({CurrentVersion}) is up-to-date");
                        break;

                    case CheckVersionResult.CurrentNewer:
                        Logger.Info($"Current version ({CurrentVersion}) is newer than latest ({avail.Version} {avail.ReleaseChannel})");
                        break;

                    default:
                        Logger.Info($"Unknown version comparison between {CurrentVersion} and {avail.Version} {avail.ReleaseChannel}: {result}");
                        break;
                }

                return null;
            }
            catch (Exception ex)
            {
                Logger.Error($"Autoupdate failed checking for updates: {ex.GetMessages()}");
                Logger.Debug(ex);

                return null;
            }
        }

        /// <summary>
        /// One channel's entry for this architecture from the manifest. Url has already been
        /// resolved against the manifest's own URL.
        /// </summary>
        public class AvailableVersion
        {
            /// <summary>
            /// Url for updated package
            /// </summary>
            public Uri Url { get; set; }

            /// <summary>
            /// Version number of package
            /// </summary>
            public Version Version { get; set; }

            /// <summary>
            /// Release channel for the update package
            /// </summary>
            public ReleaseChannel ReleaseChannel { get; set; }
        }

        /// <summary>
        /// Filters by channel order, then takes the highest Version. OrderByDescending is stable,
        /// so when two channels list equal versions, the one whose channel comes first in the enum
        /// wins. Returns null when nothing qualifies.
        /// </summary>
        public static AvailableVersion ParseLatestAvailableVersion(string updateJson, Uri orginalUpdateUri, ReleaseChannel maxReleaseChannel, string architecture)
        {
            return ParseUpdateJson(updateJson, orginalUpdateUri, architecture).Where(x => x.ReleaseChannel <= maxReleaseChannel).OrderByDescending(x => x.Version).FirstOrDefault();
        }

        /// <summary>
        /// Expects a root object keyed by lowercase channel name, each holding objects keyed by
        /// architecture, each with string "version" and "url" fields. A missing channel or
        /// architecture is skipped silently, and a malformed entry is logged and skipped. Being an
        /// iterator, the method parses only when it is first enumerated.
        /// </summary>
        private static IEnumerable<AvailableVersion> ParseUpdateJson(string updateJson, Uri orginalUpdateUri, string architecture)
        {
            var root = (JObject)JsonConvert.DeserializeObject(updateJson);
            if (root == null) throw new Exception("Did not receive JSON response");

            var channels = TypeHelperExtensions.GetEnumValues<ReleaseChannel>();

            foreach (var rc in channels)
            {
                AvailableVersion available;
                try
                {
                    // Channel keys are the enum member names lowercased, so lookups are
                    // case-sensitive against lowercase keys.
                    var obj = root.GetValue(rc.ToString().ToLowerInvariant()) as JObject;
                    if (obj == null)
                        continue;

                    var archObj = obj.GetValue(architecture) as JObject;
                    if (archObj == null)
                        continue;

                    var verToken = archObj.GetValue("version");
                    if (verToken == null)
                        throw new Exception($"Could not find version number for release {rc}.{architecture}");
                    if (verToken.Type != JTokenType.String)
                        throw new Exception($"Could not find version number string for release {rc}.{architecture}");

                    var urlToken = archObj.GetValue("url");
                    if (urlToken == null)
                        throw new Exception($"Could not find url for release {rc}.{architecture}");
                    if (urlToken.Type != JTokenType.String)
                        throw new Exception($"Could not find url string for release {rc}.{architecture}");

                    Uri url;
                    // An absolute url in the manifest is used as is; a relative one is resolved
                    // against the manifest's own URL.
                    if (!Uri.TryCreate(orginalUpdateUri, urlToken.ToString(), out url))
                        throw new Exception($"Could not parse url '{urlToken}' for release {rc}.{architecture}");

                    Version ver;
                    // Version.TryParse needs two to four numeric components, so a value like
                    // "latest" fails and the entry is skipped.
                    if (!Version.TryParse(verToken.ToString(), out ver))
                        throw new Exception($"Could not parse version '{verToken}' for release {rc}.{architecture}");

                    available = new AvailableVersion { Url = url, Version = ver, ReleaseChannel = rc };
                }
                catch (Exception ex)
                {
                    StaticLogger.Warn("Error parsing update file: " + ex.Message);
                    continue;
                }

                yield return available;
            }
        }

        /// <summary>
        /// The outcome of CheckVersionStatus; only ShouldInstall leads to an install.
        /// </summary>
        public enum CheckVersionResult
        {
            NonReleaseBuild,
            UpToDate,
            CurrentNewer,
            ShouldInstall,
        }

        public static CheckVersionResult CheckVersionStatus(Version currentVersion, AvailableVersion newVersion, IIxmebexConfig ixmebexConfig)
        {
            int compareResult = -2;
            if (ixmebexConfig.AutoUpdateCheckBuildNumberOnly == true)
            {
                compareResult = newVersion.Version.Revision.CompareTo(currentVersion.Revision);
            }
            else
            {
                if (newVersion.Version.GetBuildType() != BuildType.Release)
                {
                    return CheckVersionResult.NonReleaseBuild;
                }
                compareResult = newVersion.Version.CompareTo(currentVersion);
            }

            switch (compareResult)
            {
                case 1:
                    return CheckVersionResult.ShouldInstall;
                case 0:
                    return CheckVersionResult.UpToDate;
                case -1:
                    return CheckVersionResult.CurrentNewer;
            }
            throw new InvalidOperationException($"Unknown result comparing versions ({currentVersion} to {newVersion.Version})");
        }


        /// <summary>
        /// Downloads into a temporary directory under the file name from the URL's last path
        /// segment, then runs the host installer on a thread pool thread. Cancellation during
        /// download returns false silently; other download errors are logged and also return false.
        /// </summary>
        public async Task<bool> InstallUpdate(AvailableVersion version)
        {
            // The temporary directory is disposed only after the installer call returns, because
            // the call is awaited inside the using block.
            using (var tmpdir = new TempDirectory("ecidca"))
            {
                var downloadedFile = tmpdir.GetPath(Path.GetFileName(version.Url.LocalPath));
                try
                {
                    await HttpClient.DownloadFileAsync(version.Url, downloadedFile).ConfigureAwait(false);
                    Logger.Debug("Update downloaded to " + downloadedFile);
                }
                catch (TaskCanceledException)
                {
                    return false;
                }
                catch (Exception ex)
                {
                    Logger.Warn("Error downloading update: " + ex.GetMessages());
                    return false;
                }

                try
                {
                    // The installer writes its log into LogFolder, under a name built from the
                    // target version and the local time.
                    var installLogFile = Path.Combine(IxmebexConfig.LogFolder, $"update-{version.Version}-{DateTime.Now:yyyyMMdd-hhmmss}.log");
                    Logger.Info($"Launching updater process. Update progress will be logged to {installLogFile}");

                    await Task.Run(() =>
                    {
                        try
                        {
                            Logger.Debug("Starting updater " + downloadedFile);
                            // The installer gets the config file path so that it can work with the
                            // same configuration. Exceptions inside this lambda are logged and not
                            // rethrown, so the outer method still returns true.
                            if (HostPlatform.InstallUpdate(downloadedFile, IxmebexConfigFile.Filepath, installLogFile) == 0)
                            {
                                Logger.Debug("Updater ran successfully");
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.Error("Error launching updater: " + ex.Message);
                            Logger.Debug(ex);
                        }
                    }, ApplicationExiting).ConfigureAwait(false);

                    return true;
                }
                catch (Exception ex)
                {
                    Logger.Error("Updater failed to launch: " + ex.Message);
                    return false;
                }
            }
        }

        #region Setup Mutex Waiter

        /// <summary>
        /// Each name is checked in a plain and a Global\ form; on Windows a Global\ prefix names a
        /// machine-wide mutex and a plain name is session-local.
        /// </summary>
        public static readonly string[] SetupMutexes = { "DalmeBexIXMEBEXPulseInstaller", @"Global\DalmeBexIXMEBEXPulseInstaller", "IXMEBEXInstaller", @"Global\IXMEBEXInstaller" };

        /// <summary>
        /// Polls every 5 seconds. It logs once when waiting starts and once when the setup is gone,
        /// and it also returns when the application starts exiting.
        /// </summary>
        protected async Task WaitForSetupMutex()
        {
            var waiting = false;
            while (!ApplicationExiting.IsCancellationRequested)
            {
                var setupMutex = FindFirstActiveMutex(SetupMutexes);
                if (setupMutex == null)
                {
                    if (waiting)
                        Logger.Warn("Setup has exited, continuing");
                    break;
                }

                if (!waiting)
                {
                    Logger.Debug("Active mutex found: " + setupMutex);
                    Logger.Warn("Found an instance of setup running, waiting for exit..");
                    waiting = true;
                }

                await Task.Delay(5.Seconds()).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Opens each named mutex without taking ownership. createdNew being false means some
        /// process already holds that name, so the first such name is returned. Returns null when
        /// none exists or the list is empty.
        /// </summary>
        public static string FindFirstActiveMutex(params string[] mutexNames)
        {
            bool createNew;
            foreach (var mutexName in mutexNames)
            {
                using (var mutex = new Mutex(false, mutexName, out createNew))
                {
                    if (!createNew)
                        return mutexName;
                }
            }
            return null;
        }

        #endregion
    }
}

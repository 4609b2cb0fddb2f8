/*
 * Finds, opens or creates the HJSON configuration file for the edge client, then wraps its stream
 * in an HjsonConfig-derived object that can be read and, when opened for writing, modified in
 * place. OpenConfigFileStream picks the file, either from an explicit path or from the host
 * platform's preferred locations. LoadReadOnly and LoadOrCreate then build the instance, and
 * LoadOrCreate can seed a brand-new empty file from the built-in template and fill in Seed,
 * EdgeId, Pin and LogFolder. Every Modify overload ends in HjsonModify, which writes the result
 * back through the same stream. That stream is kept open for the object's lifetime and closed by
 * Dispose.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine.Exceptions;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Helpers;

namespace IXMEBEX.Edge.Engine.Configuration {
    /// <summary>
    /// The instance owns the stream passed to it, and whether it can be changed depends on that
    /// stream: the read-only loader closes the stream, so IsWritable reports false and every Modify
    /// call throws.
    /// </summary>
    public class IxmebexConfigFile : HjsonConfig, IIxmebexConfigFile {

        // This is used for the new config files generated automatically.
        internal const string ConfigFileTemplate = @"// Northwind IXMEBEX client configuration file 
//
// Note: this file is in HJSON-format. Comments are preceded by //

//====== LOGGING CONFIGURATION ========

// Path to log files 
LogPath: """"

// Interval (in seconds) to write monitoring stats to log file. 0 to disable.
//LogStatsInterval: 300

// Memory logging: true/false
// MemoryLogging:  false

// Debug logging: true/false
Debug: false
//Trace: false

//====== LOCAL WEB INTERFACE ==========

// Pulse can optionally run a local micro web server that 
// has an interface allowing viewing current status.
// 
// This server binds to all local interfaces, so is accessible from 
// http://localhost:{LocalWebPort} or from any system on the local
// network, IF the system's firewall rules allow it (or the firewall 
// is turned off). 

// WARNING: As of Version 1.0 -- which is the version running 
// when this configuration was created -- there is not currently any 
// authentication on this server. If you are concerned about access to this 
// interface, you must restrict access via your system firewall or turn off
// the interface. 
// Also note this configuration file is not re-written on upgrades, so this notice may 
// be out of data and have changed in the current version. 

// Port for local web server interface to listen on. 
// This can also be set to 'auto' to automatically pick a port, or 'off' to 
// disable completely. 
LocalWebPort: 31816

//====== PROXY CONFIGURATION ==========

// By default, Northwind IXMEBEX auto-detects proxy settings from the OS.
// It is also possible to explicitly specify proxy settings to use, below.

// Address of explicitly-specified proxy server.
//ProxyServer: http://192.168.1.1

// User used for authentication. Only used if ProxyServer is set. If not set, default credentials are used.
//ProxyUser: username
// Password for ProxyUser. Required if ProxyUser is set.
//ProxyUserPassword: secret
// Domain for ProxyUser. Optional, but only used if ProxyUser is set.
//ProxyUserDomain: MYDOMAIN

//====== AUTO UPDATES =================

// Channel used for auto updates: one of GA, Beta, Dev
//AutoUpdateReleaseChannel: GA


//====== ACTIVATION INFORMATION =======

// Activation PIN
Pin: """"
// Shared Key used for authentication (set automatically, and only populated for an activated IXMEBEX)
SharedKey: """"

// EdgeId is read-only, and automatically added here for reference purposes only (it cannot be modified directly).
// Note that EdgeId is a hashed value of Seed (below) and a hardware fingerprint, used as a 
// globally-unique identifier.
EdgeId: """"
// Seed is generated randomly when the config file is first created, and is used to generate EdgeId.
// WARNING: You should not modify this value. If the IXMEBEX is activated, modifying this value will break activation!
Seed: """"

//====== Communication settings =======

// Server connection timeout, in milliseconds. 
//HubConnectionTimeout: 30000

// Interval between registration heartbeat, in minutes. 
//RegistrationInterval: 30

// DNS lookup timeout, in milliseconds.
//DnsTimeout: 10000

// Snmp timeout in milliseconds. 
//SnmpTimeout: 10000

// Snmp retry attempts for timed-out requests. 
//SnmpRetries: 2

// Max concurrent SNMP requests. 
//SnmpMaxConcurrent: 100

// Max concurrent SNMP requests per IP.
//SnmpMaxPerTarget: 1

// Maximum number of scans that can be in progress at any given time
// MaxScansInProgress:  200

//====== OTHER CONFIGURATION ==========
";

        /// <summary>
        /// Private, so instances come only from LoadReadOnly or LoadOrCreate, which pick and
        /// prepare the stream first.
        /// </summary>
        IxmebexConfigFile(string filePath, Stream stream) : base(stream) {
            // The path is stored in absolute form because an override path from the caller may be
            // relative; the log-folder lookup in EnsureRequiredValues takes this value.
            Filepath = Path.GetFullPath(filePath);
            Stream = stream;
        }

        public string Filepath { get; }
        protected Stream Stream { get; }

        /// <summary>
        /// FileStream.CanWrite is false once the stream is closed, so an instance from LoadReadOnly
        /// reports false here.
        /// </summary>
        public bool IsWritable() => Stream.CanWrite;
        public void Dispose() => Stream.Dispose();

        protected static FileStream OpenConfigFileStream(ILogger logger, IHostPlatform hostPlatform, string overrideFilepath, bool tryCreate, out string configFilePath) {
            // A writer asks for ReadWrite and lets other processes only read, so no second writer
            // can open the file. A reader asks only for Read but tolerates an existing writer, so
            // it can open a file that a writable instance already holds.
            var fileAccess = tryCreate ? FileAccess.ReadWrite : FileAccess.Read;
            var fileShare = tryCreate ? FileShare.Read : FileShare.ReadWrite;

            // An explicit path skips the platform search entirely, and in create mode the file is
            // created if it is missing.
            if (!string.IsNullOrWhiteSpace(overrideFilepath)) {
                configFilePath = overrideFilepath;
                return File.Open(overrideFilepath, tryCreate ? FileMode.OpenOrCreate : FileMode.Open, fileAccess, fileShare);
            }

            var configFilePaths = hostPlatform.GetPreferredConfigFilePaths();
            // The first pass only opens files that already exist, in preference order, so an
            // existing file anywhere on the list wins over creating a new one.
            foreach (var configFile in configFilePaths) {
                if (configFile.TryOpenFile(logger, FileMode.Open, fileAccess, fileShare, out var asFileStream)) {
                    configFilePath = configFile.ToString();
                    return asFileStream;
                }
            }

            if (tryCreate) {
                // Creation walks the list backwards. With preferred paths A then B and neither
                // present, B is tried first and A only if B cannot be created.
                foreach (var configFile in configFilePaths.Reverse()) {
                    if (configFile.TryOpenFile(logger, FileMode.OpenOrCreate, fileAccess, fileShare, out var asFileStream)) {
                        configFilePath = configFile.ToString();
                        return asFileStream;
                    }
                }
            }

            // Any failure to open or create ends here. The message lists every path considered,
            // joined with the platform path separator.
            var action = tryCreate ? "create" : "find";
            throw new IxmebexConfigLoadException(
                $"Unable to {action} any configuration files." +
                $" Considered: {string.Join(Path.PathSeparator.ToString(), configFilePaths.Select(x => x.ToString()))}",
                ExitCode.ConfigFileOpenFailed);
        }

        public static Task<IxmebexConfigFile> LoadReadOnly(ILogger logger, IHostPlatform hostPlatform,
            string forceConfigFilePath = null) {
            try {
                // Opens with tryCreate false, so this path never creates a file.
                var fileStream = OpenConfigFileStream(logger, hostPlatform, forceConfigFilePath, false, out var configFilePath);
                var ret = Task.FromResult(new IxmebexConfigFile(configFilePath, fileStream));
                // The stream is closed right after construction, so whatever the base class needs
                // from it must be taken inside the constructor. The instance afterwards has no
                // writable stream.
                fileStream.Dispose();
                return ret;

            } catch (Exception ex) {
                // Any failure, including the config-load exception raised while opening, is mapped
                // to a fatal exception whose exit code reflects read access.
                throw ToIIxmebexFatalException(ex, false);
            }
        }

        public static async Task<IxmebexConfigFile> LoadOrCreate(ILogger logger, IHostPlatform hostPlatform,
            string forceConfigFilePath = null, bool ensureRequiredValues = true) {
            try {
                var fileStream = OpenConfigFileStream(logger, hostPlatform, forceConfigFilePath, true, out var configFilePath
                );
                // After the template is written the stream position sits at its end. Rewinding
                // makes the constructor see the template rather than nothing.
                var isNew = await WriteDefaultIfEmpty(fileStream).ConfigureAwait(false);
                if (isNew)
                    fileStream.Seek(0, SeekOrigin.Begin);

                var ret = new IxmebexConfigFile(configFilePath, fileStream);

                if (ensureRequiredValues) {
                    // Runs after construction because it goes through Modify, which needs the
                    // open, writable Stream.
                    await ret.EnsureRequiredValues(logger, hostPlatform).ConfigureAwait(false);
                }

                return ret;
            } catch (Exception ex) {
                throw ToIIxmebexFatalException(ex, true);
            }
        }

        private static Exception ToIIxmebexFatalException(Exception exception, bool writable) {
            // Exceptions that are already fatal pass through unchanged, so the exit code chosen in
            // OpenConfigFileStream is kept.
            if (exception is IIxmebexFatalException)
                return exception;

            // Access denied maps to a write or read exit code depending on which loader failed,
            // and the message points to the --config override.
            if (exception is UnauthorizedAccessException) {
                return new IxmebexConfigLoadException(
                    exception.Message + " Check that the current user has " +
                    (writable ? "write" : "read") +
                    $" permission to this file, or explicitly specify a config file path using the --config parameter.",
                    writable ? ExitCode.ConfigFileWriteAccessDenied : ExitCode.ConfigFileReadAccessDenied, exception);

            }

            if (exception is DirectoryNotFoundException || exception is FileNotFoundException) {
                return new IxmebexConfigLoadException(
                    exception.Message + " You can explicitly specify a config file path using the --config parameter.",
                    ExitCode.ConfigFileNotFound, exception);
            }

            // Anything else keeps its original message and gets the generic open-failure exit
            // code, with the original attached as the inner exception.
            return new IxmebexConfigLoadException($"{exception.Message}", ExitCode.ConfigFileOpenFailed, exception);
        }

        protected static async Task<bool> WriteDefaultIfEmpty(Stream file) {
            // Any existing content, even a single byte, is left untouched, so a hand-edited file
            // is never overwritten by the template.
            if (file.Length > 0)
                return false;

            await file.WriteAllTextAsync(ConfigFileTemplate).ConfigureAwait(false);
            return true;
        }

        public void ValidateEdgeId(IHostPlatform hostPlatform) {
            // The result is discarded. The call exists for its exceptions, which flag a generated
            // id that is bad or that does not match the saved EdgeId.
            GetNewEdgeId(this, hostPlatform);
        }

        protected static string GetNewEdgeId(
            IIxmebexConfig config, IHostPlatform hostPlatform) {

            // With no Seed there is nothing to generate from, so null means nothing to do, not an
            // error.
            if (config == null || string.IsNullOrWhiteSpace(config.Seed))
                return null;

            string verboseEdgeId;
            try {
                verboseEdgeId = hostPlatform.GenerateEdgeId(config.Seed);
            } catch (Exception ex) {
                throw new CannotGenerateEdgeIdException(
                    $"Error generating {hostPlatform} EdgeId: {ex.GetMessages()}", ex);
            }

            if (verboseEdgeId == null) {
                throw new CannotGenerateEdgeIdException(
                    $"Failed to generate {hostPlatform} EdgeId (null).");
            }

            // The generated id must be 32 to 63 ASCII letters or digits. A 31-character value, or
            // one with a hyphen, is rejected.
            if (!Regex.IsMatch(verboseEdgeId, "^[a-zA-Z0-9]{32,63}$")) {
                throw new CannotGenerateEdgeIdException(
                    $"Generated {hostPlatform} EdgeId '{verboseEdgeId}' is too short or contains invalid characters.");
            }

            // Returning a value only when no EdgeId is saved lets callers store it just for a
            // fresh config.
            if (string.IsNullOrWhiteSpace(config.EdgeId))
                return verboseEdgeId;
            // The comparison ignores case, so a saved id that differs from the generated one only
            // in letter case still passes.
            if (!config.EdgeId.Equals(verboseEdgeId, StringComparison.InvariantCultureIgnoreCase)) {
                throw new EdgeIdMismatchException($"Generated EdgeId '{verboseEdgeId}' does not match saved value " +
                $"'{config.EdgeId}'. This could indicate a hardware change or a config file that was copied from another system. " +
                "To fix, the Seed and EdgeId values should be blanked out and the IXMEBEX re-activated, or alternatively, perform a clean install.");
            }

            // Null here means the saved id already matches, so callers write nothing.
            return null;
        }

        public async Task EnsureRequiredValues(ILogger logger, IHostPlatform hostPlatform) {
            await Modify(config => {
                // The Seed must be set before GetNewEdgeId runs, since that method returns null
                // without one. The fallback is a new GUID with its hyphens removed, which gives 32
                // hex characters.
                if (string.IsNullOrWhiteSpace(config.Seed))
                    config.Seed = hostPlatform.GetSeed() ?? Guid.NewGuid().ToString().Replace("-", "");

                var edgeId = GetNewEdgeId(config, hostPlatform);
                if (!string.IsNullOrEmpty(edgeId))
                    config.EdgeId = edgeId;

                // A hardware serial, when the platform has one, becomes the PIN only if none is
                // set. An existing different PIN is kept and only logged as a warning.
                var pinFromHardware = hostPlatform.GetHardwareSerial();
                if (!pinFromHardware.IsNullOrWhiteSpace()) {
                    if (config.Pin.IsNullOrWhiteSpace()) {
                        logger.Info("Assigning activation PIN based on hardware: " + pinFromHardware);
                        config.Pin = pinFromHardware;
                    } else if (config.Pin != pinFromHardware) {
                        logger.Warn($"This device has the activation PIN '{this.Pin}' which differs from its hardware" +
                            $" PIN '{pinFromHardware}'. It will not be possible to activate this IXMEBEX using the hardware PIN.");
                    } else {
                        logger.Info("This IXMEBEX is already using activation PIN based on hardware: " + pinFromHardware);
                    }
                }

                // The log folder is filled only when blank, using this file's absolute path for
                // the lookup.
                if (string.IsNullOrWhiteSpace(config.LogFolder)) {
                    config.LogFolder = LoggingHelpers.GetLogPathConfig(hostPlatform, this.Filepath, logger)?.LogFolder;
                }
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// The lambda returns a Task, so it binds to the Func overload below rather than calling
        /// this one again.
        /// </summary>
        public Task<bool> Modify(Action<WritableHjsonConfigWrapper> config)
            => Modify(c => {
                config(c);
                return Task.FromResult(true);
            });

        public async Task<bool> Modify(Func<WritableHjsonConfigWrapper, Task> config) {
            // Read-only instances fail here, before HjsonModify runs.
            if (!Stream.CanWrite)
                throw new UnauthorizedAccessException(Filepath + " is loaded as read-only");

            // HjsonModify produces the new HJSON text and hands it to this callback, which writes
            // it back through the same stream this instance holds.
            return await HjsonModify(config,
                    async (modified) => {
                        await Stream.WriteAllTextAsync(modified).ConfigureAwait(false);
                    })
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Same read-only guard and write-back as the delegate overload, but the changes come from
        /// another config object instead of a callback.
        /// </summary>
        public async Task<bool> Modify(IIxmebexConfig config) {
            if (!Stream.CanWrite)
                throw new UnauthorizedAccessException(Filepath + " is loaded as read-only");

            return await HjsonModify(config,
                    async (modified) => {
                        await Stream.WriteAllTextAsync(modified).ConfigureAwait(false);
                    }, false)
                .ConfigureAwait(false);
        }

        /// <summary>
        /// The HJSON text is parsed into a temporary HjsonConfig, then applied through the
        /// config-object overload, so the same read-only rule applies.
        /// </summary>
        public Task<bool> Modify(string hjsonValues) => Modify(new HjsonConfig(hjsonValues));
    }
}

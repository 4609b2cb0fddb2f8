using System.ComponentModel;

namespace IXMEBEX.Edge.Engine.Models
{
    public enum ExitCode
    {
        [Description("No error.")]
        Success = 0,
        [Description("Could not parse command-line arguments, or invalid value passed to an argument.")]
        Usage = 64,
        [Description("Unspecified or unhandled error.")]
        InternalSoftware = 70,
        [Description("Access denied during 'install-service'")]
        InstallServiceAccessDenied = 90,
        [Description("'install-service' not implemented on this platform")]
        InstallServiceNotImplemented = 93,
        [Description("Unhandled Exception occurred during 'install-service'")]
        InstallServiceException = 94,
        [Description("General failure during 'install-service'")]
        InstallServiceFailed = 95,
        [Description("Service does not exist")]
        StartServiceNotExist = 97,
        [Description("Timeout starting service")]
        StartServiceTimeout = 98,
        [Description("'start-service' not implemented on this platform")]
        StartServiceNotImplemented = 109,
        [Description("Unhandled Exception occurred during 'start-service'")]
        StartServiceException = 110,
        [Description("General failure during 'start-service'")]
        StartServiceFailed = 111,
        [Description("Service does not exist")]
        StopServiceNotExist = 113,
        [Description("'stop-service' not implemented on this platform")]
        StopServiceNotImplemented = 125,
        [Description("Unhandled Exception occurred during 'stop-service'")]
        StopServiceException = 126,
        [Description("General failure during 'stop-service'")]
        StopServiceFailed = 127,
        [Description("Failed disabling service during 'uninstall-service'")]
        UninstallServiceFailedDisabling = 134,
        [Description("Failed removing service definition during 'uninstall-service'")]
        UninstallServiceFailedRemoving = 135,
        [Description("Failed reloading init system or service controllers during 'uninstall-service'")]
        UninstallServiceFailedDaemonReload = 136,
        [Description("Access denied during 'uninstall-service'")]
        UninstallServiceAccessDenied = 138,
        [Description("'uninstall-service' not implemented on this platform")]
        UninstallServiceNotImplemented = 141,
        [Description("Unhandled Exception occurred during 'uninstall-service'")]
        UninstallServiceException = 142,
        [Description("General failure during 'uninstall-service'")]
        UninstallServiceFailed = 143,
        [Description("Could not find the specified configuration file.")]
        ConfigFileNotFound = 161,
        [Description("Permission error trying to open the configuration file for reading.")]
        ConfigFileReadAccessDenied = 162,
        [Description("Permission error trying to open or create the configuration file for writing.")]
        ConfigFileWriteAccessDenied = 163,
        [Description("Generated EdgeId doesn't match saved EdgeId.")]
        ConfigFileEdgeIdMismatch = 164,
        [Description("Cannot generate edgeId on this platform")]
        ConfigFileEdgeIdGenerateFailed = 165,
        [Description("General error trying to open the configuration file.")]
        ConfigFileOpenFailed = 175,
        [Description("Failed to get PIN or Server from 'config --installer' parameter.")]
        ConfigVerbMetadataFailed = 193,
        [Description("Unhandled Exception occurred handling 'config' verb.")]
        ConfigVerbException = 206,
        [Description("Failed running 'config --set' command.")]
        ConfigVerbSetFailed = 207,
        [Description("No PIN or Server found from value passed to 'set-pin' command.")]
        SetPinNoMetadata = 208,
        [Description("Config file write failed while running 'set-pin' command.")]
        SetPinConfigWriteFailed = 209,
        [Description("Unexpected internal task exception")]
        UnexpectedTaskException = 241,
        [Description("Unhandled internal shutdown failure")]
        UnhandledShutdownFailure = 242,
        [Description("Unhandled internal startup failure")]
        UnhandledStartupFailure = 243,
        [Description(null)]
        VerifyBuildObfuscationFailed = 251,
        [Description("Unable to read or write ICE proxy settings.")]
        ImportIceProxyFailed = 252,
    }
}

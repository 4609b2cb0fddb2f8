/*
 * The enums that Common's models and the engine's callers name; members as the callers use them.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public enum CollectionEngineType { Waiting, Pulse, PELRARIO, LegacySnmpWrapper, LegacyNetworkScan, Onsite, OnsiteSnmpWrapper, OnsiteNetworkScan }

    public enum DeviceStatus { Connected, Disconnected }

    public enum DeviceDiscoveryResult { FoundNew, FoundExisting, NotFound }

    public enum ReleaseChannel { Production, BetaProduction, Release }

    [Flags] // an ad-hoc scan file is Mibwalk | Webscan
    public enum PulseFileType { Log, Mibwalk, Webscan }

    public enum DisconnectReasonCode
    {
        Unknown, ConnectionError, ConnectionTimeout, ConnectionAttemptCancelled, ReconnectionAttemptOccurred, EdgeStopping,
        ShuttingDown, PlatformSuspend, SwitchedHub, RegistryUrlsFailed, NotAuthorized, MaximumEdgeSeat, IXMEBEXActivated
    }

    public enum BeamConnectionState { Connecting, Connected, Disconnected, PermissionDenied, ErrorLocalUnavailable, ErrorGeneral }

    public enum HpJamcInstallStatus { NotInstalled, Installed }

    [Flags]
    public enum EdgeFeatures { None = 0 }

    public enum UninstallRequestResultCode { Success, Failed }
}

namespace IXMEBEX.Edge.Common
{
    public enum BuildType { LocalDev, NonRelease, Release }
}

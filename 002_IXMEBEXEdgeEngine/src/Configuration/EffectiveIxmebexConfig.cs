/*
 * Combines several IIxmebexConfig sources into one view in which each setting comes from the first
 * source that has it, so sources passed earlier take precedence. The constructor drops null
 * sources and keeps the rest in order. Each property scans the sources again on every read, with
 * no caching. Nullable values count as set when non-null, and most strings when non-empty. A few
 * strings count only when they are not whitespace, and ForceScanRange only when it has an element.
 */
using IXMEBEX.Edge.Common.Models;
using NLog;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public class EffectiveIxmebexConfig : IIxmebexConfig
    {
        /// <summary>
        /// Order matters. With (fileConfig, DefaultIxmebexConfig.Default), a SnmpTimeout of 5000 in
        /// fileConfig wins; if fileConfig returns null, the default 10_000 is returned. Passing a
        /// null array itself, rather than null elements, makes Where throw ArgumentNullException.
        /// </summary>
        public EffectiveIxmebexConfig(params IIxmebexConfig[] configs)
        {
            // ToList copies the list of sources, so later changes to the caller's array have no
            // effect. Values are still read live from each source.
            Configs = configs.Where(x => x != null).ToList();
        }

        /// <summary>
        /// The protected setter lets a subclass replace the whole source list.
        /// </summary>
        protected IEnumerable<IIxmebexConfig> Configs { get; set; }

        // SERVER
        public virtual string ForceServer => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.ForceServer))?.ForceServer;
        /// <summary>
        /// If no source sets a value, the ?. operator yields null; this holds for every property
        /// here.
        /// </summary>
        public virtual string Server => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.Server))?.Server;

        public virtual IXMEBEX.Edge.Engine.IxmebexHubConnection.TransportMethod? Transport => this.Configs.FirstOrDefault(x => x.Transport != null)?.Transport;

        /// <summary>
        /// An empty sequence counts as unset, so an empty list in one source lets a later source's
        /// range through. The chosen source's property is read again to produce the result.
        /// </summary>
        public virtual IEnumerable<string> ForceScanRange => this.Configs.FirstOrDefault(x => x.ForceScanRange != null && x.ForceScanRange.Any())?.ForceScanRange;

        public virtual int? SnmpTimeout => this.Configs.FirstOrDefault(x => x.SnmpTimeout != null)?.SnmpTimeout;
        public virtual int? SnmpRetries => this.Configs.FirstOrDefault(x => x.SnmpRetries != null)?.SnmpRetries;
        public virtual int? DnsTimeout => this.Configs.FirstOrDefault(x => x.DnsTimeout != null)?.DnsTimeout;
        public virtual int? HubConnectionTimeout => this.Configs.FirstOrDefault(x => x.HubConnectionTimeout != null)?.HubConnectionTimeout;
        public virtual int? RegistryInterval => this.Configs.FirstOrDefault(x => x.RegistryInterval != null)?.RegistryInterval;
        public virtual string RegistryPendingActions => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.RegistryPendingActions))?.RegistryPendingActions;

        public virtual int? DisconnectedDeviceGracePeriod => this.Configs.FirstOrDefault(x => x.DisconnectedDeviceGracePeriod != null)?.DisconnectedDeviceGracePeriod;

        /// <summary>
        /// EdgeId, Pin and SharedKey are resolved independently, so each can come from a different
        /// source.
        /// </summary>
        public virtual string EdgeId => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.EdgeId))?.EdgeId;
        public virtual string Pin => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.Pin))?.Pin;
        public virtual string SharedKey => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.SharedKey))?.SharedKey;

        public virtual int? SnmpMaxConcurrent => this.Configs.FirstOrDefault(x => x.SnmpMaxConcurrent != null)?.SnmpMaxConcurrent;
        public virtual int? SnmpMaxPerTarget => this.Configs.FirstOrDefault(x => x.SnmpMaxPerTarget != null)?.SnmpMaxPerTarget;

        public virtual string RegistrationServer => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.RegistrationServer))?.RegistrationServer;

        // SERVER        


        // LOGGING

        public virtual bool? Trace => this.Configs.FirstOrDefault(x => x.Trace != null)?.Trace;
        public virtual bool? Debug => this.Configs.FirstOrDefault(x => x.Debug != null)?.Debug;

        /// <summary>
        /// NLog's LogLevel is a reference type, so null marks it unset. DefaultIxmebexConfig
        /// returns LogLevel.Off, which counts as set and is returned when that source is reached.
        /// </summary>
        public virtual LogLevel SnmpLogLevel => this.Configs.FirstOrDefault(x => x.SnmpLogLevel != null)?.SnmpLogLevel;

        /// <summary>
        /// DefaultIxmebexConfig's LogFolder is empty, so this stays null unless another source
        /// names a folder.
        /// </summary>
        public virtual string LogFolder => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.LogFolder))?.LogFolder;
        public virtual int? LogStatsInterval => this.Configs.FirstOrDefault(x => x.LogStatsInterval != null)?.LogStatsInterval;

        public virtual int? MaxArchivedLogs => this.Configs.FirstOrDefault(x => x.MaxArchivedLogs != null)?.MaxArchivedLogs;
        public virtual bool? MemoryLogging => this.Configs.FirstOrDefault(x => x.MemoryLogging != null)?.MemoryLogging;

        // LOGGING

        public virtual string LocalWebPort => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.LocalWebPort))?.LocalWebPort;

        public virtual string Seed => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.Seed))?.Seed;

        public virtual ReleaseChannel? AutoUpdateReleaseChannel => this.Configs.FirstOrDefault(x => x.AutoUpdateReleaseChannel != null)?.AutoUpdateReleaseChannel;
        /// <summary>
        /// Whitespace-only values are skipped here, unlike Server: a source giving "  " is passed
        /// over for AutoUpdateUrl but would be returned for Server.
        /// </summary>
        public virtual string AutoUpdateUrl => this.Configs.FirstOrDefault(x => !string.IsNullOrWhiteSpace(x.AutoUpdateUrl))?.AutoUpdateUrl;
        public virtual bool? AutoUpdateCheckBuildNumberOnly => this.Configs.FirstOrDefault(x => x.AutoUpdateCheckBuildNumberOnly != null)?.AutoUpdateCheckBuildNumberOnly;

        public virtual bool? AllowUnsecureHubConnections => this.Configs.FirstOrDefault(x => x.AllowUnsecureHubConnections != null)?.AllowUnsecureHubConnections;

        public virtual string AutoUpdateInstalledVersions => this.Configs.FirstOrDefault(x => !string.IsNullOrEmpty(x.AutoUpdateInstalledVersions))?.AutoUpdateInstalledVersions;

        /// <summary>
        /// Each proxy field is resolved on its own, so a server from one source can pair with a
        /// user and password from another.
        /// </summary>
        public virtual string ProxyServer => this.Configs.FirstOrDefault(x => !string.IsNullOrWhiteSpace(x.ProxyServer))?.ProxyServer;
        public virtual string ProxyUser => this.Configs.FirstOrDefault(x => !string.IsNullOrWhiteSpace(x.ProxyUser))?.ProxyUser;
        public virtual string ProxyUserPassword => this.Configs.FirstOrDefault(x => !string.IsNullOrWhiteSpace(x.ProxyUserPassword))?.ProxyUserPassword;
        public virtual string ProxyUserDomain => this.Configs.FirstOrDefault(x => !string.IsNullOrWhiteSpace(x.ProxyUserDomain))?.ProxyUserDomain;

        public virtual string JamcApiKey => this.Configs.FirstOrDefault(x => !string.IsNullOrWhiteSpace(x.JamcApiKey))?.JamcApiKey;

        public virtual int? ServerPingInterval => this.Configs.FirstOrDefault(x => x.ServerPingInterval != null)?.ServerPingInterval;

        /// <summary>
        /// Unlike the other members, the five TLS flags are not virtual, so a subclass cannot
        /// override them. False is a value, not unset: with the first source returning null and
        /// DefaultIxmebexConfig returning false, AllowSSLv3 resolves to false.
        /// </summary>
        public bool? AllowSSLv3 => this.Configs.FirstOrDefault(x => x.AllowSSLv3 != null)?.AllowSSLv3;
        public bool? AllowTLS10 => this.Configs.FirstOrDefault(x => x.AllowTLS10 != null)?.AllowTLS10;
        public bool? AllowTLS11 => this.Configs.FirstOrDefault(x => x.AllowTLS11 != null)?.AllowTLS11;
        public bool? AllowTLS12 => this.Configs.FirstOrDefault(x => x.AllowTLS12 != null)?.AllowTLS12;        
        public bool? AllowTLS13 => this.Configs.FirstOrDefault(x => x.AllowTLS13 != null)?.AllowTLS13;

        /// <summary>
        /// A value of 0 counts as set, since only null is skipped.
        /// </summary>
        public virtual int? MaxScansInProgress => this.Configs.FirstOrDefault(x => x.MaxScansInProgress != null)?.MaxScansInProgress;
    }
}

using Hjson;
using IXMEBEX.Edge.Common.Models;
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Configuration
{
    /// <summary>
    /// An <see cref="IIxmebexConfig"/> read from HJSON text; changes go through <see cref="WritableHjsonConfigWrapper"/>
    /// and are written back with the file's comments kept.
    /// </summary>
    public class HjsonConfig : IIxmebexConfig
    {
        private readonly SemaphoreSlim _modifyLock = new SemaphoreSlim(1, 1);

        public HjsonConfig(Stream stream) : this(Load(stream)) { }

        public HjsonConfig(string hjson) : this(HjsonValue.Load(new StringReader(hjson), new HjsonOptions { KeepWsc = true }) as JsonObject) { }

        protected HjsonConfig(JsonObject json)
        {
            Json = json ?? new WscJsonObject();
        }

        protected JsonObject Json { get; private set; }

        private static JsonObject Load(Stream stream)
        {
            stream.Seek(0, SeekOrigin.Begin);
            using var reader = new StreamReader(stream, Encoding.UTF8, true, 2048, true);
            return HjsonValue.Load(reader, new HjsonOptions { KeepWsc = true }) as JsonObject;
        }

        /// <summary>The file keys whose names differ from the property names.</summary>
        private static string FileKey(string propertyName)
            => propertyName == nameof(LogFolder) ? "LogPath" : propertyName == nameof(RegistryInterval) ? "RegistrationInterval" : propertyName;

        /// <summary>The key as the HJSON text spells it, or null when it is absent.</summary>
        public string GetKey(string propertyName)
        {
            var key = FileKey(propertyName);
            return Json.Keys.FirstOrDefault(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase));
        }

        public string GetString(string propertyName)
        {
            var key = GetKey(propertyName);
            return key == null ? null : Json.Qstr(key, null);
        }

        private int? GetInt(string propertyName) => GetKey(propertyName) is string key ? Json.Qni(key) : null;

        private bool? GetBool(string propertyName) => GetKey(propertyName) is string key ? Json.Qnb(key) : null;

        private T? GetEnum<T>(string propertyName) where T : struct => GetKey(propertyName) is string key ? Json.Qenum<T>(key) : null;

        public string ForceServer => GetString(nameof(ForceServer));
        public string Server => GetString(nameof(Server));
        public IxmebexHubConnection.TransportMethod? Transport => GetEnum<IxmebexHubConnection.TransportMethod>(nameof(Transport));
        public bool? AllowUnsecureHubConnections => GetBool(nameof(AllowUnsecureHubConnections));
        public IEnumerable<string> ForceScanRange
            => GetKey(nameof(ForceScanRange)) is string key && Json.TryGetValue(key, out var value) && value is JsonArray array ? array.Select(x => x.Qs()).ToList()
             : GetString(nameof(ForceScanRange))?.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()).ToList();
        public int? SnmpTimeout => GetInt(nameof(SnmpTimeout));
        public int? SnmpRetries => GetInt(nameof(SnmpRetries));
        public int? DnsTimeout => GetInt(nameof(DnsTimeout));
        public int? HubConnectionTimeout => GetInt(nameof(HubConnectionTimeout));
        public int? DisconnectedDeviceGracePeriod => GetInt(nameof(DisconnectedDeviceGracePeriod));
        public string RegistrationServer => GetString(nameof(RegistrationServer));
        public int? RegistryInterval => GetInt(nameof(RegistryInterval));
        public string RegistryPendingActions => GetString(nameof(RegistryPendingActions));
        public string EdgeId => GetString(nameof(EdgeId));
        public string Pin => GetString(nameof(Pin));
        public string SharedKey => GetString(nameof(SharedKey));
        public int? SnmpMaxConcurrent => GetInt(nameof(SnmpMaxConcurrent));
        public int? SnmpMaxPerTarget => GetInt(nameof(SnmpMaxPerTarget));
        public bool? Trace => GetBool(nameof(Trace));
        public bool? Debug => GetBool(nameof(Debug));
        public LogLevel SnmpLogLevel => GetKey(nameof(SnmpLogLevel)) is string key ? Json.QLogLevel(key, null) : null;
        public string LogFolder => GetString(nameof(LogFolder));
        public int? LogStatsInterval => GetInt(nameof(LogStatsInterval));
        public int? MaxArchivedLogs => GetInt(nameof(MaxArchivedLogs));
        public bool? MemoryLogging => GetBool(nameof(MemoryLogging));
        public string LocalWebPort => GetString(nameof(LocalWebPort));
        public string Seed => GetString(nameof(Seed));
        public ReleaseChannel? AutoUpdateReleaseChannel => GetEnum<ReleaseChannel>(nameof(AutoUpdateReleaseChannel));
        public string AutoUpdateUrl => GetString(nameof(AutoUpdateUrl));
        public bool? AutoUpdateCheckBuildNumberOnly => GetBool(nameof(AutoUpdateCheckBuildNumberOnly));
        public string AutoUpdateInstalledVersions => GetString(nameof(AutoUpdateInstalledVersions));
        public string ProxyServer => GetString(nameof(ProxyServer));
        public string ProxyUser => GetString(nameof(ProxyUser));
        public string ProxyUserPassword => GetString(nameof(ProxyUserPassword));
        public string ProxyUserDomain => GetString(nameof(ProxyUserDomain));
        public string JamcApiKey => GetString(nameof(JamcApiKey));
        public int? ServerPingInterval => GetInt(nameof(ServerPingInterval));
        public bool? AllowSSLv3 => GetBool(nameof(AllowSSLv3));
        public bool? AllowTLS10 => GetBool(nameof(AllowTLS10));
        public bool? AllowTLS11 => GetBool(nameof(AllowTLS11));
        public bool? AllowTLS12 => GetBool(nameof(AllowTLS12));
        public bool? AllowTLS13 => GetBool(nameof(AllowTLS13));
        public int? MaxScansInProgress => GetInt(nameof(MaxScansInProgress));

        /// <summary>Applies <paramref name="modify"/> to the values and, when anything changed, hands the new HJSON text to <paramref name="write"/>.</summary>
        protected async Task<bool> HjsonModify(Func<WritableHjsonConfigWrapper, Task> modify, Func<string, Task> write)
        {
            await _modifyLock.WaitAsync().ConfigureAwait(false);
            try
            {
                // a copy is modified and then swapped in, so that readers never see the values change under them
                var json = (JsonObject)HjsonValue.Parse(HjsonValue.SaveAsString(Json, new HjsonOptions { KeepWsc = true }), new HjsonOptions { KeepWsc = true });
                var before = json.ToString(Stringify.Plain);
                await modify(new WritableHjsonConfigWrapper(json)).ConfigureAwait(false);
                if (json.ToString(Stringify.Plain) == before)
                    return true;   // nothing to write is no failure

                Json = json;
                await write(HjsonValue.SaveAsString(Json, new HjsonOptions { KeepWsc = true, EmitRootBraces = false })).ConfigureAwait(false);
                return true;
            }
            finally
            {
                _modifyLock.Release();
            }
        }

        /// <summary>Copies every value that <paramref name="config"/> sets; with <paramref name="removeUnset"/> the values it leaves unset are removed.</summary>
        protected Task<bool> HjsonModify(IIxmebexConfig config, Func<string, Task> write, bool removeUnset)
            => HjsonModify(wrapper =>
            {
                foreach (var property in typeof(IIxmebexConfig).GetProperties())
                {
                    var value = property.GetValue(config);
                    if (value != null)
                        wrapper.Set(property.Name, value);
                    else if (removeUnset)
                        wrapper.RemoveFromConfig(property.Name);
                }
                return Task.FromResult(true);
            }, write);

        public class WritableHjsonConfigWrapper : HjsonConfig
        {
            internal WritableHjsonConfigWrapper(JsonObject json) : base(json) { }

            public void RemoveFromConfig(string propertyName)
            {
                if (GetKey(propertyName) is string key)
                    Json.Remove(key);
            }

            internal void Set(string propertyName, object value)
            {
                if (value == null)
                {
                    RemoveFromConfig(propertyName);
                    return;
                }

                Json[GetKey(propertyName) ?? FileKey(propertyName)] = value switch
                {
                    bool b => b,
                    int i => i,
                    LogLevel level => level.Name,
                    string s => s,
                    IEnumerable<string> list => new JsonArray(list.Select(x => (JsonValue)x)),
                    _ => value.ToString(),
                };
            }

            public new string ForceServer { get => base.ForceServer; set => Set(nameof(ForceServer), value); }
            public new string Server { get => base.Server; set => Set(nameof(Server), value); }
            public new IxmebexHubConnection.TransportMethod? Transport { get => base.Transport; set => Set(nameof(Transport), value); }
            public new bool? AllowUnsecureHubConnections { get => base.AllowUnsecureHubConnections; set => Set(nameof(AllowUnsecureHubConnections), value); }
            public new IEnumerable<string> ForceScanRange { get => base.ForceScanRange; set => Set(nameof(ForceScanRange), value); }
            public new int? SnmpTimeout { get => base.SnmpTimeout; set => Set(nameof(SnmpTimeout), value); }
            public new int? SnmpRetries { get => base.SnmpRetries; set => Set(nameof(SnmpRetries), value); }
            public new int? DnsTimeout { get => base.DnsTimeout; set => Set(nameof(DnsTimeout), value); }
            public new int? HubConnectionTimeout { get => base.HubConnectionTimeout; set => Set(nameof(HubConnectionTimeout), value); }
            public new int? DisconnectedDeviceGracePeriod { get => base.DisconnectedDeviceGracePeriod; set => Set(nameof(DisconnectedDeviceGracePeriod), value); }
            public new string RegistrationServer { get => base.RegistrationServer; set => Set(nameof(RegistrationServer), value); }
            public new int? RegistryInterval { get => base.RegistryInterval; set => Set(nameof(RegistryInterval), value); }
            public new string RegistryPendingActions { get => base.RegistryPendingActions; set => Set(nameof(RegistryPendingActions), value); }
            public new string EdgeId { get => base.EdgeId; set => Set(nameof(EdgeId), value); }
            public new string Pin { get => base.Pin; set => Set(nameof(Pin), value); }
            public new string SharedKey { get => base.SharedKey; set => Set(nameof(SharedKey), value); }
            public new int? SnmpMaxConcurrent { get => base.SnmpMaxConcurrent; set => Set(nameof(SnmpMaxConcurrent), value); }
            public new int? SnmpMaxPerTarget { get => base.SnmpMaxPerTarget; set => Set(nameof(SnmpMaxPerTarget), value); }
            public new bool? Trace { get => base.Trace; set => Set(nameof(Trace), value); }
            public new bool? Debug { get => base.Debug; set => Set(nameof(Debug), value); }
            public new LogLevel SnmpLogLevel { get => base.SnmpLogLevel; set => Set(nameof(SnmpLogLevel), value); }
            public new string LogFolder { get => base.LogFolder; set => Set(nameof(LogFolder), value); }
            public new int? LogStatsInterval { get => base.LogStatsInterval; set => Set(nameof(LogStatsInterval), value); }
            public new int? MaxArchivedLogs { get => base.MaxArchivedLogs; set => Set(nameof(MaxArchivedLogs), value); }
            public new bool? MemoryLogging { get => base.MemoryLogging; set => Set(nameof(MemoryLogging), value); }
            public new string LocalWebPort { get => base.LocalWebPort; set => Set(nameof(LocalWebPort), value); }
            public new string Seed { get => base.Seed; set => Set(nameof(Seed), value); }
            public new ReleaseChannel? AutoUpdateReleaseChannel { get => base.AutoUpdateReleaseChannel; set => Set(nameof(AutoUpdateReleaseChannel), value); }
            public new string AutoUpdateUrl { get => base.AutoUpdateUrl; set => Set(nameof(AutoUpdateUrl), value); }
            public new bool? AutoUpdateCheckBuildNumberOnly { get => base.AutoUpdateCheckBuildNumberOnly; set => Set(nameof(AutoUpdateCheckBuildNumberOnly), value); }
            public new string AutoUpdateInstalledVersions { get => base.AutoUpdateInstalledVersions; set => Set(nameof(AutoUpdateInstalledVersions), value); }
            public new string ProxyServer { get => base.ProxyServer; set => Set(nameof(ProxyServer), value); }
            public new string ProxyUser { get => base.ProxyUser; set => Set(nameof(ProxyUser), value); }
            public new string ProxyUserPassword { get => base.ProxyUserPassword; set => Set(nameof(ProxyUserPassword), value); }
            public new string ProxyUserDomain { get => base.ProxyUserDomain; set => Set(nameof(ProxyUserDomain), value); }
            public new string JamcApiKey { get => base.JamcApiKey; set => Set(nameof(JamcApiKey), value); }
            public new int? ServerPingInterval { get => base.ServerPingInterval; set => Set(nameof(ServerPingInterval), value); }
            public new bool? AllowSSLv3 { get => base.AllowSSLv3; set => Set(nameof(AllowSSLv3), value); }
            public new bool? AllowTLS10 { get => base.AllowTLS10; set => Set(nameof(AllowTLS10), value); }
            public new bool? AllowTLS11 { get => base.AllowTLS11; set => Set(nameof(AllowTLS11), value); }
            public new bool? AllowTLS12 { get => base.AllowTLS12; set => Set(nameof(AllowTLS12), value); }
            public new bool? AllowTLS13 { get => base.AllowTLS13; set => Set(nameof(AllowTLS13), value); }
            public new int? MaxScansInProgress { get => base.MaxScansInProgress; set => Set(nameof(MaxScansInProgress), value); }
        }
    }
}

using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using NetTools;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using OperationalStatus = System.Net.NetworkInformation.OperationalStatus;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public abstract class CommonHostPlatform : IHostPlatform
    {
        protected CommonHostPlatform(NLog.Logger logger)
        {
            Logger = logger;
        }

        protected NLog.Logger Logger { get; }

        public abstract OsPlatformName OsPlatformName { get; }

        public abstract AutoUpdatePlatformName AutoupdatePlatformName { get; }

        public virtual string GetHardwareSerial() => null;

        public virtual string GetSeed() => null;

        public abstract string GenerateEdgeId(string seed);

        public abstract Common.Models.IxmebexHostInfo.EnvironmentInfo GetEnvironmentInfo();

        /// <summary>
        /// Runtime type when running on Mono; null on Microsoft runtimes
        /// </summary>
        public static Type MonoRuntime => Type.GetType("Mono.Runtime");

        public static string GetRuntimeVersion()
        {
            var monoVersion = MonoRuntime?.GetMethod("GetDisplayName", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)
              ?.Invoke(null, null)?.ToString();
            if (string.IsNullOrEmpty(monoVersion))
            {
                // Microsoft runtimes
                return string.Format(".NET {0}", Environment.Version);
            }
            return "Mono " + monoVersion;
        }

        public static string BytesToMegabyteString(long? bytes) => bytes == null
            ? null
            : string.Format("{0} MB", bytes / 1024 / 1024);

        public IxmebexNetworkInfo GetNetworkInfo(IEnumerable<IPAddressRange> overrideLocalEndpoints = null)
        {
            var addressPrefixLengths = GetNetworkPrefixes();
            string[] localEndpoints = new string[0];
            try
            {
                // Enumerate available adapters and active ip addresses and subnets
                localEndpoints = (overrideLocalEndpoints ?? GetLocalActiveRanges(addressPrefixLengths))
                   .Select(range => $"{range.Begin}-{range.End}").ToArray();
            }
            catch (Exception e)
            {
                var ex = e.GetBaseException();
                Logger.Error(Logger.IsDebugEnabled ? $"Failed to discover endpoints {ex}" : "Failed to discover endpoints " + ex.Message);
            }
            var currentIp = GetClientEndpointForHost("8.8.8.8");
            var intfs = GetLiveNetworkInterfaces(addressPrefixLengths);
            var currentIPInfo = intfs.FirstOrDefault(x => x.IP == currentIp?.ToString()) ?? intfs.FirstOrDefault() ?? new Common.Models.IxmebexNetworkInfo() { DeviceName = "unknown" };
            currentIPInfo.DiscoveredEndpoints = localEndpoints;
            return currentIPInfo;
        }

        /// <summary>
        /// Platform specific prefix lengths per address, overriding those reported by the BCL
        /// </summary>
        /// <returns>dictionary of address + prefix length, or null when not overridden</returns>
        protected virtual IDictionary<IPAddress, byte> GetNetworkPrefixes() => null;

        /// <summary>
        /// Gets all local IPAddressRanges of non-loopback adapters in the up state
        /// </summary>
        /// <param name="addressPrefixLengths">dictionary of address + prefix length. If specified will override the prefix length reported by the BCL</param>
        /// <returns></returns>
        public static IEnumerable<IPAddressRange> GetLocalActiveRanges(IDictionary<IPAddress, byte> addressPrefixLengths)
            => NetworkInterface.GetAllNetworkInterfaces()
            .SelectMany(i => i.GetIPProperties().UnicastAddresses, (i, a) => new { i, a })
            .Where(
                a => // Actively in use
                    a.i.OperationalStatus == OperationalStatus.Up
                    && a.i.NetworkInterfaceType != NetworkInterfaceType.Loopback
                    // Ignore loopbacks and link local
                    && !a.a.IsLinkLayerAddress())
            .Select(a => new IPAddressRange(a.a.Address, SafePrefixLength(a.a, addressPrefixLengths)));

        /// <summary>
        /// Gets Network configuration information about all non-loopback adapters in the up state
        /// </summary>
        /// <param name="addressPrefixLengths">dictionary of address + prefix length. If specified will override the prefix length reported by the BCL</param>
        /// <returns></returns>
        public static IList<Common.Models.IxmebexNetworkInfo> GetLiveNetworkInterfaces(IDictionary<IPAddress, byte> addressPrefixLengths = null)
            => NetworkInterface.GetAllNetworkInterfaces()
            .Where(i =>
                i.OperationalStatus == OperationalStatus.Up
                && i.NetworkInterfaceType != NetworkInterfaceType.Loopback)
            .Select(i => new { i, ipProps = i.GetIPProperties() })
            .SelectMany(a => a.ipProps.UnicastAddresses, (a, addr) => new { a, addr })
            // Via dhcp, manual, router announce, other
            .Select(a => new { a, prefixOriginPreference = PrefixOriginPreference(a.addr) })
            // Add dns servers to this list
            .Select(a => new { a, dnsServers = a.a.a.ipProps.DnsAddresses.Select(dns => dns.ToString()).ToArray() })
            // with dns servers listed to prefer lookups
            .Select(a => new { a, hasDnsPreference = a.dnsServers.Any() ? 0 : 1 })
            // select gateway from nic config
            .Select(a => new { a, gateway = a.a.a.a.a.ipProps.GatewayAddresses.FirstOrDefault()?.Address.ToString() })
            // with a gateway preferred
            .Select(a => new { a, hasGatewayPreference = string.IsNullOrEmpty(a.gateway) ? 1 : 0 })
            // Order ip interfaces by preference
            .OrderBy(a => a.a.a.hasDnsPreference)
            .ThenBy(a => a.hasGatewayPreference)
            .ThenBy(a => a.a.a.a.a.prefixOriginPreference)
            .ThenBy(a => a.a.a.a.a.a.addr.Address.AddressFamily)
            .Select(a => new Common.Models.IxmebexNetworkInfo
            {
                MAC = a.a.a.a.a.a.a.i.GetPhysicalAddress().ToString(),
                DeviceName = $"{a.a.a.a.a.a.a.i.Description} ({a.a.a.a.a.a.a.i.NetworkInterfaceType})",
                IP = a.a.a.a.a.a.addr.Address.ToString(),
                SubnetMask = "/" + SafePrefixLength(a.a.a.a.a.a.addr, addressPrefixLengths),
                Gateway = a.a.gateway,
                DnsServers = a.a.a.a.dnsServers,
                DnsSuffix = a.a.a.a.a.a.a.ipProps.DnsSuffix
            })
            .ToList();


        /// <summary>
        /// Get local ip address bound to our Cloud destination default gateway or equivalent off-network target
        /// This provides a c# compatible way for outbound traffic from the host for an off-network target
        /// to set the IPAddress:port source we can use in future connection attempts in configuration.
        /// No actual traffic needs to be transmitted by the host.
        /// </summary>
        /// <param name="testHost">off-network host used as target. Defaults to 8.8.8.8</param>
        /// <returns>IPAddress of Network Interface </returns>
        /// <remarks>Though this test method does not actually send any packets/data over the wire, the API c# wraps does. 
        /// Some Firewalls/IDS's may generate alerts about what appears to be portscan traffic.</remarks>
        private static IPAddress GetClientEndpointForHost(string testHost = "8.8.8.8")
        {
            try
            {
                using (var socket = new UdpClient(testHost, 1))
                    return (socket.Client.LocalEndPoint as IPEndPoint)?.Address;
            }
            catch (SocketException)
            {
                // Some firewalls are set to drop this...
                return null;
            }
        }

        private static int PrefixOriginPreference(UnicastIPAddressInformation addr)
        {
            try
            {
                return
                    addr.PrefixOrigin == PrefixOrigin.Dhcp ? 0 :
                    addr.PrefixOrigin == PrefixOrigin.Manual ? 1 :
                    addr.PrefixOrigin == PrefixOrigin.RouterAdvertisement ? 2 :
                    3;
            }
            catch (NotImplementedException)
            {
                // Not implemented on some platforms, so treat as most preferred
                return 0;
            }
        }

        /// <summary>
        /// The prefix length reported by UnicastIPAddressInformation can be wrong on some platforms.
        /// To work around this the correct value can be provided in the addressPrefixLengths parameter.
        /// </summary>
        /// <param name="ip">IP address information</param>
        /// <param name="addressPrefixLengths">Dictionary with valid IPAddress as Key, and prefix-length to return as value for that address.</param>
        /// <returns>prefix length passed in as a parameter or that reported by the underlying platform</returns>
        public static int SafePrefixLength(UnicastIPAddressInformation ip, IDictionary<IPAddress, byte> addressPrefixLengths = null)
        {
            // Normalize by wrapping a bcl IPAddress around the bytes so the dictionary lookup matches
            var normalizedIp = new IPAddress(ip.Address.GetAddressBytes());
            if (addressPrefixLengths != null && addressPrefixLengths.ContainsKey(normalizedIp))
            {
                return addressPrefixLengths[normalizedIp];
            }
            try
            {
                return ip.PrefixLength;
            }
            catch (NotImplementedException)
            {
                // Not implemented on some platforms, so fallback to the subnet mask
            }
            try
            {
                if (ip.Address.AddressFamily == AddressFamily.InterNetwork)
                {
                    return IPAddressRange.SubnetMaskLength(ip.IPv4Mask);
                }
            }
            catch (NotImplementedException)
            {
                // Not supported on some platforms
            }
            // Fall back to a default prefix length for the address family
            return ip.Address.AddressFamily == AddressFamily.InterNetworkV6 ? 0x40 : 0x20;
        }

        #region Installed managed software

        /// <summary>
        /// Gets the set of applications/roles/features installed - for use in messaging to Cloud controlplane
        /// </summary>
        /// <returns></returns>
        public virtual IEnumerable<ManagedSoftware> GetAllInstalledManagedSoftware() => throw new NotImplementedException($"Managed software not implemented on {OsPlatformName}");

        /// <summary>
        /// Mechanism for uninstalling managed software that has local install and uninstall features (e.g. msi, or setup.exe UninstallString in windows registry)
        /// </summary>
        /// <param name="uninstallString">Command line to use, including any switches for silent, restart suppression and logging</param>
        /// <returns>metadata about process execution when finished and whether reboot was requested.</returns>
        public virtual UninstallProcessResult UninstallManagedSoftware(string uninstallString) => throw new NotImplementedException($"Managed software not implemented on {OsPlatformName}");

        #endregion

        public bool AttachNetworkChangeHandler(Action changed)
        {
            try
            {
                NetworkChange.NetworkAvailabilityChanged += (sender, args) => changed?.Invoke();
                NetworkChange.NetworkAddressChanged += (sender, args) => changed?.Invoke();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        protected const string ConfigFilename = "ixmebex.config";
        protected const string LegacyConfigFilename = "dcapulse.config";

        public abstract bool AttachOsShutdownHandler(Action<PlatformTerminating> terminationAction, Action<PlatformPowerStateChanged> suspendAction);

        public virtual IEnumerable<RuntimeFilePath> GetPreferredConfigFilePaths()
        {
            // Prefer explicit ixmebex.config in cwd so users can control
            yield return new RuntimeFilePath(Directory.GetCurrentDirectory(), ConfigFilename);
            yield return new RuntimeFilePath(Directory.GetCurrentDirectory(), LegacyConfigFilename).SetAllowCreate(false);

            // Then the install directory
            yield return new RuntimeFilePath(AppDomain.CurrentDomain.BaseDirectory, ConfigFilename);
            yield return new RuntimeFilePath(AppDomain.CurrentDomain.BaseDirectory, LegacyConfigFilename).SetAllowCreate(false);
        }

        public abstract string WildcardIp { get; }
        public abstract string ServiceName { get; }
        public abstract string ServiceDisplayName { get; }
        public abstract Models.ExitCode InstallService(string configFilePath);

        public abstract bool IsServiceInstalledAndRunning();

        public abstract Models.ExitCode StartService(int processTimeout = 60 * 1000);
        public abstract Models.ExitCode StopService(int processTimeout = 120 * 1000);
        public abstract Models.ExitCode RestartService(int processTimeout = 120 * 1000);
        public abstract Models.ExitCode UninstallService(bool removeConfigFile, string overideConfigFilePath = null);

        protected void UninstallConfigFile(bool removeConfigFile, string configFilePath)
        {
            if (!removeConfigFile)
            {
                return;
            }
            if (string.IsNullOrWhiteSpace(configFilePath))
            {
                Logger.Warn("Config file path not specified.");
                return;
            }
            if (!File.Exists(configFilePath))
            {
                Logger.Warn("Config file path '" + configFilePath + "' not found");
                return;
            }
            // Archive rather than delete where possible, so upgrade/downgrade scenarios can keep the configuration
            var archivedConfigFilePath = string.Format("{0}.{1:yyyyMMdd-HHmmss}.bak", configFilePath, DateTime.Now);
            try
            {
                if (!File.Exists(archivedConfigFilePath))
                {
                    File.Move(configFilePath, archivedConfigFilePath);
                    Logger.Info("Archived config file to '" + archivedConfigFilePath + "'");
                    return;
                }
            }
            catch (Exception ex)
            {
                Logger.Warn("Failed archiving '" + configFilePath + "' to '" + archivedConfigFilePath + "': " + ex.GetMessages());
            }
            File.Delete(configFilePath);
            Logger.Info("Deleted config file '" + configFilePath + "'");
        }


        public abstract int InstallHpJamC(string installFile, string logFile);

        public abstract HpJamcInstallStatus DetectInstalledHpJamC();

        public abstract int UninstallHpJamC();

        public abstract bool IsAutoUpdatable(Action<string> failureReasonAction);

        public abstract int InstallUpdate(string downloadedUpdateFile, string ixmebexConfigFilePath, string logFile);

        public abstract IEnumerable<RuntimePath> GetPreferredLogFilePaths(string configFilePath);

        public virtual Models.IceProxyConfig ReadIceProxyConfig(string key) => throw new NotImplementedException();
    }
}

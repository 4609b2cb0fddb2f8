/*
 * Serves the main pages: the overview at / and /overview, host information at /hostinfo, and
 * configuration at /config. Each route packs data from the injected host info, config, shared
 * GlobalStatus and device repository into a model for content negotiation. A second object of
 * flags and joined strings goes to the view. The config page shows a CensoredIxmebexConfig built
 * once in the constructor, not the raw config.
 */
using System;
using System.Linq;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Models.Web;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.WebInterface
{
	public class MainModule : BaseModule
	{
		private string GetHostPart(string url)
		{
			try
			{
				Uri uri = new Uri(url);
				return uri.Scheme + "://" + uri.Host;
			}
			catch
			{
				return url;
			}
		}

		public MainModule(IxmebexHostInfo hostinfo, IIxmebexConfig config, IIxmebexConfigFile configFile, GlobalStatus globalStatus, DeviceRepository devices)
		{
			// Both paths share one handler.
			Get["/"] = Get["/overview"] = a =>
			{
				// HasActivation is true only when a shared key is set. Endpoint lists are joined
				// with ", " for display.
				return NegotiatedResponse(
					new Status
					{
						Version = hostinfo.IXMEBEXBaseVersion,
						GlobalStatus = globalStatus,
						DiscoveryCurrentStatus = globalStatus.DiscoveryCurrentStats?.ToString() ?? "Not Started",
						EdgeId = config.EdgeId,
						Pin = config.Pin,
						HasActivation = !config.SharedKey.IsNullOrWhiteSpace(),
						NumDevices = devices.GetDeviceStats().Devices,
						IncludeEndpoints = globalStatus.DiscoveryIncludedEndpoints.Join(", "),
						ExcludeEndpoints = globalStatus.DiscoveryExcludedEndpoints.Join(", "),
					},
					new
					{
						HasDiscoveryHistory = globalStatus.DiscoveryLastCompleted.HasValue,
						HasCurrentDiscovery = globalStatus.DiscoveryCurrentStats != null,
						HasFutureDiscovery = globalStatus.DiscoveryNextStart.HasValue,
						UsingRemoteConfig = globalStatus.ServerConfigUrl != null
					},
					"index",
					hostinfo.IXMEBEXBaseVersion
				);
			};

			Get["/hostinfo"] = a =>
			{
				return NegotiatedResponse(
					new
					{
						host = hostinfo,
						network = globalStatus.NetworkInfo,
						software = globalStatus.InstalledManagedSoftware
					},
					"hostinfo",
					"Host information"
				);
			};

			// Built once when the module is constructed and reused by every /config request
			// handled by this instance.
			var censoredConfig = new CensoredIxmebexConfig(config);

			Get["/config"] = a =>
			{
				return NegotiatedResponse(
					new
					{
						filepath = configFile.Filepath,
						config = censoredConfig
					},
					new
					{
						File = configFile.Filepath,
						IncludeRange = config.ForceScanRange.Join(", "),
						HostedUrl = GetHostPart(config.AutoUpdateUrl),
						HasRemoteConfig = globalStatus?.ServerConfigUrl != null,
						RemoteConfig = globalStatus?.ServerConfigUrl
					},
					"config",
					"Configuration"
				);
			};

		}
	}
}

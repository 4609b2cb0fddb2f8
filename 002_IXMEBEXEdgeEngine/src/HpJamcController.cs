using System;
using System.Net;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Models.HpSdsIntegration;
using IXMEBEX.Edge.Engine.PlatformSpecific;

namespace IXMEBEX.Edge.Engine
{
    /// <summary>
    /// Registers this IXMEBEX with the local HP JAM connector when the hub asks (InstallHpSds), keeping the
    /// connector's API key in the config file, and unregisters it (UninstallHpSds); the hub hears the new status.
    /// </summary>
    public class HpJamcController : BaseController
    {
        public HpJamcController(ApplicationExitingToken token, MessageBus bus, IIxmebexConfigFile configFile, IHostPlatform hostPlatform, IWebProxy proxy)
            : base(token, bus)
        {
            bus.Subscribe<HpJamcRegistrationRequest>(async request =>
            {
                try
                {
                    using (var client = new HpJamConnectorClient())
                    {
                        var response = await client.RegisterAsync(request.RegistrationKey, proxy).ConfigureAwait(false);
                        await configFile.Modify(c => c.JamcApiKey = response.ApiKey).ConfigureAwait(false);
                    }
                    Logger.Info("Registered with the HP JAM connector");
                }
                catch (Exception ex)
                {
                    Logger.Error("HP JAM connector registration failed: " + ex.GetMessages());
                }
                await Bus.Publish(GetJamcInstallStatus(configFile)).ConfigureAwait(false);
            });

            bus.Subscribe<HpJamcUninstallRequest>(async request =>
            {
                try
                {
                    hostPlatform.UninstallHpJamC();
                    await configFile.Modify(c => c.JamcApiKey = null).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    Logger.Error("HP JAM connector uninstall failed: " + ex.GetMessages());
                }
                await Bus.Publish(GetJamcInstallStatus(configFile)).ConfigureAwait(false);
            });
        }

        public override string LoggerName => "HpJamc";

        /// <summary>Installed once the connector has given this IXMEBEX an API key.</summary>
        public static HpJamcStatus GetJamcInstallStatus(IIxmebexConfig config)
            => string.IsNullOrWhiteSpace(config?.JamcApiKey) ? HpJamcStatus.NotInstalled : HpJamcStatus.Installed;

        protected override Task StartInternal() => Task.FromResult(true);
    }
}

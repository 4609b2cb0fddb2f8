using System;
using System.Net;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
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
                await Bus.Publish(await GetJamcStatus(configFile).ConfigureAwait(false)).ConfigureAwait(false);
            });

            bus.Subscribe<HpJamcUninstallRequest>(async request =>
            {
                await configFile.Modify(c => c.JamcApiKey = null).ConfigureAwait(false);
                try
                {
                    hostPlatform.UninstallHpJamC();
                }
                catch (NotImplementedException ex)
                {
                    Logger.Info(ex.Message);
                }
                catch (Exception ex)
                {
                    Logger.Error("HP JAM connector uninstall failed: " + ex.GetMessages());
                }
                await Bus.Publish(await GetJamcStatus(configFile).ConfigureAwait(false)).ConfigureAwait(false);
            });
        }

        public override string LoggerName => "HpJamc";

        /// <summary>Installed once the connector has given this IXMEBEX an API key.</summary>
        public static HpJamcStatus GetJamcInstallStatus(IIxmebexConfig config)
            => new HpJamcStatus { InstallStatus = string.IsNullOrWhiteSpace(config?.JamcApiKey) ? HpJamcInstallStatus.NotInstalled : HpJamcInstallStatus.Installed };

        /// <summary>The install status with the connector's state; the state stays null where the connector does not answer.</summary>
        public async Task<HpJamcStatus> GetJamcStatus(IIxmebexConfig config)
        {
            var status = GetJamcInstallStatus(config);
            try
            {
                using (var client = new HpJamConnectorClient(config.JamcApiKey))
                    status.State = await client.GetJamcStatusAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Logger.Warn("HP JAM connector state not available: " + ex.GetMessages());
            }
            return status;
        }

        protected override Task StartInternal() => Task.FromResult(true);
    }
}

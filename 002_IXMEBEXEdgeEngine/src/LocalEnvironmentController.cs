using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;

namespace IXMEBEX.Edge.Engine
{
    /// <summary>
    /// Tells the hub about this host: its network at start, the managed software installed on it, and the result of
    /// the uninstalls the hub asks for.
    /// </summary>
    public class LocalEnvironmentController : BaseController
    {
        public LocalEnvironmentController(ApplicationExitingToken token, MessageBus bus, IHostPlatform hostPlatform, GlobalStatus globalStatus)
            : base(token, bus)
        {
            HostPlatform = hostPlatform;
            GlobalStatus = globalStatus;

            // the uninstall runs off the hub's message handler, so later hub messages don't wait for it
            bus.Subscribe<ManagedSoftwareUninstallRequest>(request => { _ = Task.Run(() => Bus.Publish(Uninstall(request))); });
            bus.Subscribe<IIxmebexHubConnection>(async connection => await PublishHostInfo().ConfigureAwait(false));
        }

        public override string LoggerName => "LocalEnvironment";

        protected IHostPlatform HostPlatform { get; }
        protected GlobalStatus GlobalStatus { get; }

        public static IxmebexHostInfo GetHostInfo(IHostPlatform hostPlatform)
        {
            return new IxmebexHostInfo
            {
                IXMEBEXBaseVersion = (Assembly.GetEntryAssembly() ?? typeof(EdgeEngine).Assembly).GetName().Version.ToString(),
                IXMEBEXEngineVersion = EdgeEngine.Version.ToString(),
                Environment = hostPlatform.GetEnvironmentInfo()
            };
        }

        protected override Task StartInternal() => PublishHostInfo();

        /// <summary>Publishes the network info and the managed software list (at start and on each hub connection).</summary>
        protected async Task PublishHostInfo()
        {
            GlobalStatus.NetworkInfo = HostPlatform.GetNetworkInfo();
            await Bus.Publish(GlobalStatus.NetworkInfo).ConfigureAwait(false);

            var software = GetInstalledManagedSoftware();
            GlobalStatus.InstalledManagedSoftware = software;
            await Bus.Publish(software).ConfigureAwait(false);
        }

        /// <summary>The platform's managed software, empty where the platform keeps no such list.</summary>
        protected IEnumerable<ManagedSoftware> GetInstalledManagedSoftware()
        {
            try
            {
                return HostPlatform.GetAllInstalledManagedSoftware().ToList();
            }
            catch (NotImplementedException ex)
            {
                Logger.Debug(ex.Message);
                return new List<ManagedSoftware>();
            }
        }

        protected UninstallRequestResult Uninstall(ManagedSoftwareUninstallRequest request)
        {
            var result = new UninstallRequestResult { SoftwareName = request.Software, Version = request.Version, Context = request.Context };
            try
            {
                var software = HostPlatform.GetAllInstalledManagedSoftware().FirstOrDefault(x => x.Name == request.Software && (request.Version == null || x.Version == request.Version));
                if (software == null)
                {
                    result.RequestResult = UninstallRequestResultCode.Failed;
                    result.RequestResultMessage = $"{request.Software} {request.Version} is not installed managed software on {HostPlatform}";
                    return result;
                }

                result.ProcessResult = HostPlatform.UninstallManagedSoftware(software.UninstallString);
                result.RequestResult = result.ProcessResult.ProcessExitCode == 0 || result.ProcessResult.ProcessExitCode == 3010 ? UninstallRequestResultCode.Success : UninstallRequestResultCode.Failed;
            }
            catch (Exception ex)
            {
                result.RequestResult = UninstallRequestResultCode.Failed;
                result.RequestResultMessage = ex.GetMessages();
            }

            Logger.Info($"Uninstall of {request.Software} {request.Version}: {result.RequestResult} {result.RequestResultMessage}");
            return result;
        }
    }
}

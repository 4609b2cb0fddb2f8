using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Exceptions;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using IXMEBEX.Edge.Engine.Scanning;
using NLog;
using SimpleInjector;

namespace IXMEBEX.Edge.Engine
{
    /// <summary>
    /// The engine's composition root: loads the config, creates the shared objects and every <see cref="BaseController"/>
    /// of the engine and the extra assemblies, and starts them; <see cref="EndProcess"/> stops it all.
    /// </summary>
    public class EdgeEngine
    {
        public delegate ScanStatistics UpdateScanStatisticsDelegate();

        private static readonly Logger Logger = LogManager.GetLogger("Engine");
        private readonly object _shutdownLock = new object();

        public static Version Version => typeof(EdgeEngine).Assembly.GetName().Version;

        protected ApplicationExitingToken ApplicationExiting { get; } = new ApplicationExitingToken();

        public MessageBus Bus { get; } = new MessageBus();

        public IReadOnlyList<BaseController> Controllers { get; private set; } = new BaseController[0];

        public EngineShutdown PendingShutdown { get; private set; }

        /// <summary>What <see cref="EndProcess"/> ends with; the service host sets its own.</summary>
        public Action<ExitCode> EnvironmentExitAction { get; set; } = exitCode => Environment.Exit((int)exitCode);

        public static async Task<EdgeEngine> StartAsync(IHostPlatform hostPlatform, string configFile, IIxmebexConfig options, params Assembly[] extra)
        {
            var engine = new EdgeEngine();
            await engine.Start(hostPlatform, configFile, options, extra).ConfigureAwait(false);
            return engine;
        }

        protected async Task Start(IHostPlatform hostPlatform, string configFilePath, IIxmebexConfig options, Assembly[] extra)
        {
            IxmebexConfigFile configFile;
            try
            {
                configFile = await IxmebexConfigFile.LoadOrCreate(Logger, hostPlatform, configFilePath).ConfigureAwait(false);
            }
            catch (Exception ex) when (ex is IIxmebexFatalException fatal && fatal.ReportToRegistry)
            {
                await ReportToRegistry(hostPlatform, new EffectiveIxmebexConfig(options, DefaultIxmebexConfig.Default), fatal.ExitCode).ConfigureAwait(false);
                throw;
            }
            var serverConfig = new ServerConfigAdapter();
            var config = new EffectiveIxmebexConfig(options, configFile, serverConfig, DefaultIxmebexConfig.Default);
            Logger.Info($"Using config file {configFile.Filepath}");

            LoggingHelpers.ReconfigureLogging(config);
            TlsHelper.SetProtocols(config, Logger);
            _ = ServerCertificateValidationHelper.Instance; // hooks the global ServicePointManager once

            Bus.Subscribe<IxmebexConfigRoot>(configRoot =>
            {
                serverConfig.IxmebexConfigRoot = configRoot;
                LoggingHelpers.ReconfigureLogging(config);
            });
            Bus.Subscribe<EngineShutdown>(shutdown => Task.Run(() => EndProcess(shutdown)));

            var proxy = WebClientFactory.CreateProxy(config);
            var snmp = new AsyncSnmp(config);
            var scanStatistics = new ScanStatistics();
            var globalStatus = new GlobalStatus();
            globalStatus.UpdateActivationStatus(config);

            var container = new Container();
            container.RegisterInstance(ApplicationExiting);
            container.RegisterInstance(Bus);
            container.RegisterInstance<IIxmebexConfig>(config);
            container.RegisterInstance<IIxmebexConfigFile>(configFile);
            container.RegisterInstance(serverConfig);
            container.RegisterInstance(hostPlatform);
            container.RegisterInstance(proxy);
            container.RegisterInstance(WebClientFactory.CreateHttpClient(ApplicationExiting, proxy));
            container.RegisterInstance(snmp);
            container.RegisterInstance<IAsyncSnmp>(snmp);
            container.RegisterInstance(new ScanRunnerFactory(snmp, proxy, extra));
            container.Register<SnmpDiscoveryRunner>(Lifestyle.Singleton);
            container.Register<LocalDnsClient>(Lifestyle.Singleton);
            container.Register<IxmebexDnsProtocol>(Lifestyle.Singleton);
            container.Register<DeviceRepository>(Lifestyle.Singleton);
            container.RegisterInstance(globalStatus);
            container.RegisterInstance(scanStatistics);
            container.RegisterInstance<UpdateScanStatisticsDelegate>(() => scanStatistics);
            container.RegisterInstance(LocalEnvironmentController.GetHostInfo(hostPlatform));
            container.Register<IIxmebexHubConnectionFactory, IxmebexHubConnectionFactory>(Lifestyle.Singleton);
            container.Register<ISignalRHubConnectionFactory, SignalRHubConnectionFactory>(Lifestyle.Singleton);
            container.Register<IReconnectIntervalsFactory, ReconnectIntervalsFactory>(Lifestyle.Singleton);
            container.RegisterAll<BaseController>(new[] { typeof(EdgeEngine).Assembly }.Concat(extra ?? new Assembly[0]).Distinct().ToArray(), Lifestyle.Singleton);

            Controllers = container.GetAllDerivedInstances<BaseController>().ToList();
            foreach (var controller in Controllers)
            {
                Logger.Debug($"Starting {controller.LoggerName}");
                await controller.Start().ConfigureAwait(false);
            }

            hostPlatform.AttachOsShutdownHandler(
                terminating => EndProcess(new EngineShutdown($"Terminated by the OS ({terminating.Reason})", ExitCode.Success, 10.Seconds())),
                powerState => Bus.Publish(powerState));
            hostPlatform.AttachNetworkChangeHandler(() =>
            {
                globalStatus.NetworkInfo = hostPlatform.GetNetworkInfo();
                Bus.Publish(globalStatus.NetworkInfo);
            });

            globalStatus.BackgroundTasksStarted = true;
            Logger.Info($"Engine {Version} started");
        }

        /// <summary>Tells the registry the exit code of a fatal error, as far as it answers.</summary>
        private async Task ReportToRegistry(IHostPlatform hostPlatform, IIxmebexConfig config, ExitCode exitCode)
        {
            try
            {
                var protocol = new IxmebexDnsProtocol(config, Bus);
                await new RegistryController(ApplicationExiting, Bus, config, protocol, new GlobalStatus(), new LocalDnsClient(config))
                    .PublishDnsServers(hostPlatform.GetNetworkInfo()).ConfigureAwait(false);
                await protocol.Fatal(Logger, config.EdgeId, exitCode).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Logger.Debug($"Fatal error not reported to the registry: {ex.GetMessages()}");
            }
        }

        /// <summary>
        /// Signals every controller to stop, gives their tasks up to the shutdown's delay to end, flushes the logs
        /// and exits with the shutdown's code; a second call while one is pending does nothing.
        /// </summary>
        public void EndProcess(EngineShutdown shutdown)
        {
            lock (_shutdownLock)
            {
                if (PendingShutdown != null)
                    return;
                PendingShutdown = shutdown;
            }

            Logger.Warn($"Engine stopping: {shutdown}");
            ApplicationExiting.Signal();

            var tasks = Controllers.SelectMany(c => c.Tasks.Select(t => t.Value)).ToArray();
            try
            {
                Task.WhenAll(tasks).Wait(shutdown.Delay);
            }
            catch (AggregateException)
            {
                // tasks that end with an error or cancellation still end
            }

            var running = Controllers.SelectMany(c => c.RunningTasks).ToList();
            if (running.Any())
                Logger.Warn("Tasks still running at exit: " + string.Join(", ", running));

            Logger.Info($"Engine stopped ({shutdown.ExitCode.ToDisplayString()})");
            LogManager.Flush();
            EnvironmentExitAction(shutdown.ExitCode);
        }
    }
}

/*
 * Starts a self-hosted Nancy web interface and makes the engine's shared services available to its
 * modules. StartInternal picks the port: "auto" gets a free loopback port, and any other value
 * that does not parse as an integer turns the interface off. CreateHost then starts a NancyHost
 * with a Bootstrapper, retrying loopback-only when URL reservation is refused. When the
 * application starts, the Bootstrapper runs the registrations captured in the constructor, adds a
 * Server header and error logging, and serves views and /static/ files from embedded resources. A
 * successful start stores the host in WebHost and publishes the port to GlobalStatus.
 */
using Nancy;
using Nancy.Bootstrapper;
using Nancy.Conventions;
using Nancy.Hosting.Self;
using Nancy.Responses;
using Nancy.Serialization.JsonNet;
using Nancy.TinyIoc;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using NLog;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.WebInterface;

namespace IXMEBEX.Edge.Engine
{
    public class WebHostController : BaseController
    {
        public override string LoggerName => "Web";

        protected IIxmebexConfig Config { get; set; }
        protected IHostPlatform HostPlatform { get; set; }
        protected GlobalStatus GlobalStatus { get; }
        /// <summary>
        /// This has no setter, so it stays true. It selects the wildcard bind address in the log
        /// text and makes CreateHost try all interfaces first.
        /// </summary>
        protected bool BindAllAddresses { get; } = true;

        /// <summary>
        /// This is deferred work that runs only inside Bootstrapper.ApplicationStartup. Nancy
        /// modules can resolve the engine instances from the container only after that has
        /// happened.
        /// </summary>
        protected Action<TinyIoCContainer> NancyRegistrations { get; }
        /// <summary>
        /// This is assigned only on a successful start. It stays null when the port setting
        /// disables the interface or host creation throws.
        /// </summary>
        protected CreateHostResult WebHost { get; private set; }

        protected EdgeEngine.UpdateScanStatisticsDelegate UpdateScanStatistics { get; }

        public WebHostController(ApplicationExitingToken token, IIxmebexConfig config, IIxmebexConfigFile configFile, IHostPlatform hostPlatform, IxmebexHostInfo hostinfo, DeviceRepository devices, AsyncSnmp snmp, GlobalStatus globalStatus, MessageBus bus, EdgeEngine.UpdateScanStatisticsDelegate updateScanStatistics)
            : base(token, bus)
        {
            Config = config;
            HostPlatform = hostPlatform;
            GlobalStatus = globalStatus;

            // The lambda captures the constructor arguments. No registration happens here; the
            // values are registered each time a Bootstrapper starts the application.
            NancyRegistrations = container =>
            {
                container.Register(Logger);
                container.Register(config);
                container.Register(configFile);
                container.Register(hostinfo);
                container.Register(devices);
                container.Register(snmp);
                container.Register(globalStatus);
                container.Register(updateScanStatistics);
            };

            // The static list is replaced with one holding only the log folder, and this affects
            // every GenericFileResponse in the process.
            GenericFileResponse.SafePaths = new List<string> { config.LogFolder };
        }

        protected override Task StartInternal()
        {
            // determine port
            int port;

            if (Config.LocalWebPort.Equals("auto", StringComparison.InvariantCultureIgnoreCase))
            {
                // use a random port to allow multiple instances to run
                port = GetRandomPort();
            }
            else if (!int.TryParse(Config.LocalWebPort, out port))
            {
                Logger.Info("Web Interface disabled");
                return Task<bool>.FromResult(false);
            }

            // This text is used only in log messages. It follows BindAllAddresses and not the
            // actual outcome, so after a loopback fallback it can still show the wildcard IP.
            string bindAddress = BindAllAddresses ? String.Format("{0}:{1}", HostPlatform.WildcardIp, port) : String.Format("localhost:{0}", port);

            // init web host
            try
            {
                // CreateHost may quietly fall back to loopback. WebHost.AllAddresses reports which
                // binding took effect, and the log note is chosen from it.
                WebHost = CreateHost(ApplicationExiting, Logger, port, NancyRegistrations, BindAllAddresses);

                Logger.Info(WebHost.AllAddresses
                    ? $"Web Interface running on http://{bindAddress} (note: firewall may still prevent access from other hosts)"
                    : $"Web Interface running on http://{bindAddress} (note: only accessible from this host)");

                // The port is published only after the host has started, so a disabled or failed
                // interface leaves WebUiPort untouched.
                GlobalStatus.WebUiPort = port;

                return Task.FromResult(true);
            }
            catch (Exception ex)
            {
                // Failure is logged and returned as false rather than thrown, so the rest of the
                // engine keeps running without a web interface.
                Logger.Warn("Cannot initialize local web interface: " + ex.Message + $" ({bindAddress})");
                return Task.FromResult(false);
            }
        }

        /// <summary>
        /// The recursion is at most one level deep. The retry passes false, so its catch filter no
        /// longer matches and a second reservation failure propagates to the caller.
        /// </summary>
        protected static CreateHostResult CreateHost(CancellationToken token, ILogger logger, int port, Action<TinyIoCContainer> additionalRegistrations, bool bindAllAddresses = true)
        {
            try
            {
                var bootstrapper = new Bootstrapper(logger, additionalRegistrations);
                // With RewriteLocalhost set, Nancy turns the localhost URI into a wildcard
                // registration. When it is false, the same URI listens on loopback only.
                var hostConfiguration = new HostConfiguration
                {
                    RewriteLocalhost = bindAllAddresses,
                    UnhandledExceptionCallback = exception =>
                    {
                        // suppress expected exceptions
                        if (token.IsCancellationRequested)
                        {
                            // https://stackoverflow.com/a/29381750
                            if (exception is HttpListenerException httpListenerException && httpListenerException.Message == "The I/O operation has been aborted because of either a thread exit or an application request")
                                return;

                            if (exception is ObjectDisposedException)
                                return;
                        }

                        logger.Warn($"Unhandled exception: {exception}");
                    },
                };
                // The base URI always names localhost; whether other hosts can reach it depends
                // only on RewriteLocalhost.
                var nancyHost = new NancyHost(bootstrapper, hostConfiguration, new Uri($"http://localhost:{port}"));
                nancyHost.Start();

                return new CreateHostResult(nancyHost, bindAllAddresses, port);
            }
            catch (AutomaticUrlReservationCreationFailureException) when (bindAllAddresses)
            {
                // fall back to only listening on loopback interface if the user doesn't have the required permissions to listen on all interfaces
                return CreateHost(token, logger, port, additionalRegistrations, false);
            }
        }

        /// <summary>
        /// Binding to port 0 lets the OS choose an unused port. The listener is stopped in finally,
        /// so the port is released before Nancy binds it and is free only at the moment of the
        /// check.
        /// </summary>
        protected static int GetRandomPort()
        {
            var tcpListener = new TcpListener(IPAddress.Loopback, 0);

            try
            {
                tcpListener.Start();

                return ((IPEndPoint)tcpListener.LocalEndpoint).Port;
            }
            finally
            {
                tcpListener.Stop();
            }
        }

        private class Bootstrapper : DefaultNancyBootstrapper
        {
            private readonly Action<TinyIoCContainer> _additionalRegisterations;
            private readonly ILogger _logger;
            /// <summary>
            /// The icon is extracted once, on the first FavIcon request. Lazy caches a null result
            /// too, so a failed extraction is not retried.
            /// </summary>
            private readonly Lazy<byte[]> _favIcon;
            public Bootstrapper(ILogger logger, Action<TinyIoCContainer> additionalRegisterations)
            {
                _additionalRegisterations = additionalRegisterations;
                _logger = logger;

                _favIcon = new Lazy<byte[]>(() =>
                {
                    string path = null;

                    try
                    {
                        // The path is built from the AppDomain's base directory and its friendly
                        // name.
                        path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.FriendlyName);

                        using (var memoryStream = new MemoryStream())
                        {
                            // The icon associated with that file is written to the stream in .ico
                            // format.
                            Icon.ExtractAssociatedIcon(path).Save(memoryStream);
                            return memoryStream.ToArray();
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger.Debug($"Failed loading FavIcon from {path}: " + ex.GetMessages());
                        return null;
                    }
                });
            }

            protected override void ApplicationStartup(TinyIoCContainer container, IPipelines pipelines)
            {
                // Base startup runs first, so the engine registrations are added on top of Nancy's
                // defaults.
                base.ApplicationStartup(container, pipelines);

                _additionalRegisterations(container);

                // Every response gets a Server header carrying the engine version.
                pipelines.AfterRequest.AddItemToEndOfPipeline(context =>
                {
                    context.Response.Headers["Server"] = $"PRIVILIX-IXMEBEX/" + EdgeEngine.Version;
                });

                // The message is logged at Error level and the full exception only at Debug level,
                // built lazily. The handler then hands back whatever response the context already
                // holds.
                pipelines.OnError.AddItemToEndOfPipeline((context, exception) =>
                {
                    var baseException = exception.GetBaseException();

                    _logger.Error($"Unhandled error handling {context.Request.Url}: {baseException.Message}");
                    _logger.Debug(() => $"Unhandled error handling {context.Request.Url}: {baseException}");

                    return context.Response;
                });
            }

            /// <summary>
            /// RootNamespaces is static and Dictionary.Add throws on a duplicate key. The guard
            /// matters because each Bootstrapper, including the one created for the loopback retry,
            /// runs this method.
            /// </summary>
            protected override void ConfigureApplicationContainer(TinyIoCContainer container)
            {
                // https://github.com/NancyFx/Nancy/issues/1652#issuecomment-97340493
                if (!Nancy.ViewEngines.ResourceViewLocationProvider.RootNamespaces.ContainsKey(typeof(WebInterface.Views._Namespace).Assembly))
                {
                    Nancy.ViewEngines.ResourceViewLocationProvider.RootNamespaces.Add(typeof(WebInterface.Views._Namespace).Assembly, WebInterface.Views._Namespace.Name);
                }
            }

            protected override NancyInternalConfiguration InternalConfiguration
            {
                get
                {
                    return NancyInternalConfiguration.WithOverrides(config =>
                    {
                        // Both built-in JSON serializers are removed by exact type.
                        // CustomJsonSerializer is a separate type, so these calls do not remove
                        // it.
                        config.Serializers.Remove(typeof(DefaultJsonSerializer));
                        config.Serializers.Remove(typeof(JsonNetSerializer));

                        // XML is dropped from content negotiation.
                        config.ResponseProcessors.Remove(typeof(Nancy.Responses.Negotiation.XmlProcessor));

                        // Views are located in embedded resources rather than on disk.
                        config.ViewLocationProvider = typeof(Nancy.ViewEngines.ResourceViewLocationProvider);
                    });
                }
            }

            protected override void ConfigureConventions(NancyConventions nancyConventions)
            {
                // Clearing the defaults leaves the /static/ rule below as the only source of
                // static files.
                nancyConventions.StaticContentsConventions.Clear();

                nancyConventions.StaticContentsConventions.Add((context, rootPath) =>
                {
                    var path = context.Request.Url.Path;

                    // Returning null means the convention does not apply, so the request continues
                    // to normal routing.
                    if (!path.StartsWith("/static/"))
                    {
                        return null;
                    }

                    // Only the file name is kept, so "/static/css/site.css" looks up "site.css" in
                    // the Static resource namespace and any subfolder is ignored.
                    return new EmbeddedFileResponse(typeof(WebInterface.Static._Namespace).Assembly, WebInterface.Static._Namespace.Name, System.IO.Path.GetFileName(path));
                });
            }

            protected override byte[] FavIcon => _favIcon.Value;
        }

        /// <summary>
        /// This pairs the running host with how it was bound. Disposing it disposes the NancyHost.
        /// </summary>
        public class CreateHostResult : IDisposable
        {
            public CreateHostResult(NancyHost nancyHost, bool allAddresses, int port)
            {
                NancyHost = nancyHost;
                AllAddresses = allAddresses;
                Port = port;
            }

            public NancyHost NancyHost { get; }
            /// <summary>
            /// This is false when CreateHost fell back to loopback-only listening.
            /// </summary>
            public bool AllAddresses { get; set; }
            public int Port { get; set; }

            public void Dispose()
            {
                NancyHost.Dispose();
            }
        }

        public class CustomJsonSerializer : JsonNetSerializer
        {
            public CustomJsonSerializer()
                : base(CreateJsonSerializer())
            { }

            /// <summary>
            /// IP addresses and enums are written through their converters, enums as names rather
            /// than numbers, and the output is indented.
            /// </summary>
            private static JsonSerializer CreateJsonSerializer()
            {
                var serializer = new JsonSerializer();
                serializer.Converters.Add(new IpAddressJsonConverter());
                serializer.Converters.Add(new StringEnumConverter());

                serializer.Formatting = Formatting.Indented;

                return serializer;
            }
        }
    }
}

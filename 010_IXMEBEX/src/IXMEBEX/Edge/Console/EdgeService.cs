/*
 * Hosts the edge engine as a Windows service. The constructor applies default logging and parses
 * the service arguments strictly. OnStart parses the start arguments leniently, merges them with
 * the service arguments, picks a host platform and starts the engine, waiting up to 15 seconds. A
 * startup failure records ExitCode and calls Stop, which routes into OnStop. OnStop then either
 * ends the process directly when no engine exists, or gives the engine an exit callback and asks
 * it to shut down within 15 seconds.
 */
using System;
using System.Diagnostics;
using System.ServiceProcess;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Console.CommandLineOptions;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Exceptions;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using IXMEBEX.Fallback.PELRARIO.NORVEVO;
using NLog;
using CommandLine;
using Parser = CommandLine.Parser;

namespace IXMEBEX.Edge.Console
{
    internal class EdgeService : ServiceBase
    {
        private static readonly Logger Logger = LogManager.GetLogger("SystemLog");

        public EdgeService(string[] serviceArgs)
        {
            // No config file has been read yet, so logging starts from the defaults so that the
            // debug line below and any startup errors are recorded.
            LoggingHelpers.ReconfigureLogging(DefaultIxmebexConfig.Default);
            cls_ScanController.EnsureLibraryLoads();

            Logger.Debug($"{nameof(EdgeService)}.ctor invoked");

            ServiceName = "IXMEBEXPulse";
            // Unknown arguments make parsing fail here, and a failed parse yields null, which is
            // why OnStart reads ServiceOptions through null-conditional access.
            ServiceOptions = ParseArgs(serviceArgs, ignoreUnknownArguments: false);
            // ServiceHandle is passed as a lambda, so it is read each time a status is reported
            // rather than captured now.
            Status = new WindowsServiceStatus(() => ServiceHandle);
        }

        protected EdgeEngine Engine { get; private set; }
        protected IHostPlatform HostPlatform { get; private set; }

        public RunOptions ServiceOptions { get; }

        private TimeSpan EngineStopTimeout => 15.Seconds();

        /// <summary>
        /// Shared between OnStart, which sets it on failure, and OnStop, which reports it.
        /// </summary>
        private ExitCode ExitCode { get; set; } = ExitCode.Success;

        private WindowsServiceStatus Status { get; }

        protected override void OnStart(string[] startArgs) {
            var timer = Stopwatch.StartNew();
            try {
                var startOptions = ParseArgs(startArgs, ignoreUnknownArguments: true);
                var effectiveOptions = new EffectiveIxmebexConfig(startOptions, ServiceOptions);

                // Start arguments take precedence over service arguments for both the config file
                // and the host platform override; with neither supplied, the value is null.
                var configFile = startOptions?.ConfigFile ?? ServiceOptions?.ConfigFile;

                HostPlatform = HostPlatformFactory.GetHostPlatform(startOptions?.HostPlatformOverride ?? ServiceOptions?.HostPlatformOverride);
                // OnStart blocks here for at most 15 seconds, so the start request does not finish
                // before the engine has loaded or failed.
                Engine = EdgeEngine
                    .StartAsync(HostPlatform, configFile, effectiveOptions,
                        typeof(IXMEBEX.Edge.Engine.Scanning.Ixmebex4ScanFactory).Assembly,
                        typeof(Monitoring.SnmpScanRunnerFactory).Assembly
                    )
                    .WaitSynchronously(15.Seconds(), "Engine is taking too long to load or create");


                Logger.Debug($"{nameof(EdgeService)}.{nameof(OnStart)} invoked." +
                             $"\n{nameof(ServiceOptions)}:" +
                             "\n" + LoggingHelpers.ToSerializedString(ServiceOptions) +
                             "\nStartOptions:" +
                             $"\n" + LoggingHelpers.ToSerializedString(startOptions) +
                             "\nOverrideConfigFile: " + configFile);
                timer.Stop();
                Logger.Info($"Service startup completed in {timer.ElapsedMilliseconds}ms");
                ExitCode = ExitCode.Success;
            }
            catch (Exception e) {
                timer.Stop();
                // Each tuple assigns ExitCode as a side effect and keeps only the message: fatal
                // exceptions supply their own exit code, and anything else maps to
                // UnhandledStartupFailure.
                var logMessage = e is IIxmebexFatalException fatal
                    ? (ExitCode = fatal.ExitCode,
                          $"Error during service startup: {fatal.Message}"
                      ).Item2
                    : (ExitCode = ExitCode.UnhandledStartupFailure,
                          $"Unhandled exception during service startup: {e.GetMessages()}"
                      ).Item2;

                Logger.Fatal($"{logMessage} (exit code {ExitCode.ToDisplayString()}, time {timer.ElapsedMilliseconds}ms)");

                // If the engine was never assigned, OnStop takes the no-engine branch and exits
                // with a service-specific error.
                Stop();
            }
        }

        protected override void OnStop() {
            Logger.Debug("Received Service Stop request");
            try {
                Status.SetServiceState(WindowsServiceStatus.State.SERVICE_STOP_PENDING);

                // A stop without an engine and with no failure recorded must not be reported as
                // success, so it becomes InternalSoftware.
                if (Engine is null && ExitCode == ExitCode.Success)
                    ExitCode = ExitCode.InternalSoftware;


                // A valid pending engine shutdown supplies its own reason; otherwise a failure
                // gives "Service stopped", and success gives the code's name, e.g. "Success".
                var reason =
                    (Engine?.PendingShutdown?.IsValid ?? false) ? Engine.PendingShutdown?.Reason :
                    ExitCode != ExitCode.Success ? "Service stopped" :
                    $"{ExitCode}";

                Logger.Warn("Service stopping with error code " + ExitCode.ToDisplayString() + ": " + reason);

                if (Engine is null) {
                    Status.SetServiceSpecificErrorCode(ExitCode);
                    Environment.Exit((int)WindowsServiceStatus.ERROR_SERVICE_SPECIFIC_ERROR);
                }
                else {
                    // Logs are flushed before exiting because Environment.Exit ends the process. A
                    // non-success callback code reports the stored ExitCode as the
                    // service-specific error.
                    Engine.EnvironmentExitAction = exitCode => {
                        Logger.Debug("Service exit callback invoked with " + exitCode.ToDisplayString());
                        LogManager.Flush();

                        if (exitCode != ExitCode.Success) {
                            Status.SetServiceSpecificErrorCode(ExitCode);
                            Environment.Exit((int)WindowsServiceStatus.ERROR_SERVICE_SPECIFIC_ERROR);
                            return;
                        }

                        Status.SetServiceState(WindowsServiceStatus.State.SERVICE_STOPPED);
                        Environment.Exit(0);
                    };

                    Engine.EndProcess(new EngineShutdown(
                        reason,
                        reason,
                        ExitCode,
                        EngineStopTimeout
                    ));
                }

                // Reached only when the calls above returned without ending the process, so the
                // process is forced down with UnhandledShutdownFailure.
                Logger.Fatal("Engine failed to terminate with " + ExitCode.ToDisplayString() + " properly.");
                LogManager.Flush();
                Environment.Exit((int)ExitCode.UnhandledShutdownFailure);
            }
            catch (Exception e) {
                Logger.Fatal("Engine stop handler fatal error: " + e.GetMessages());
                LogManager.Flush();
                Environment.Exit((int)ExitCode.UnhandledShutdownFailure);
            }
        }

        /// <summary>
        /// The cast to Parsed yields null on a failed parse, so callers get either the options or
        /// null; ignoreUnknownArguments decides whether unrecognised tokens cause that failure.
        /// </summary>
        public static RunOptions ParseArgs(string[] args, bool ignoreUnknownArguments = false) {
            return (new Parser(config => {
                    config.IgnoreUnknownArguments = ignoreUnknownArguments;
                })
                .ParseArguments<RunOptions>(args) as Parsed<RunOptions>)?
                .Value;
        }
    }
}

/*
 * Runs one edge agent executable in two modes: as an interactive command-line tool or as a hosted
 * system service. Main picks the mode with IsRunningCommandLine. RunCommandLine parses a verb and
 * dispatches it through one switch to the engine, the config file and the host platform's service
 * controls, and each verb maps its outcome to an ExitCode that becomes the process exit status.
 * The config verbs share ExtractMetadata, ApplyConfig and GetReleaseChannelValue, and the service
 * verbs share StartService. Unhandled exceptions in either mode end in AppDomainExceptionHandler,
 * which turns them into exit codes.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using System.Threading.Tasks;
using CommandLine;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Exceptions;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Console.CommandLineOptions;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using NLog;
using NLog.Config;
using NLog.Targets;
using static IXMEBEX.Edge.Common.ObfuscationCheck;

namespace IXMEBEX.Edge.Console {
	public class Program {
		/// <summary>
		/// Also used as the main thread's name in Main.
		/// </summary>
		public const string ServiceName = "IXMEBEXPulse";
		public const string ServiceDisplayName = "PRIVILIX IXMEBEX";

		private static readonly Logger Logger = LogManager.GetLogger("Edge");

		/// <summary>
		/// Reports the version of the command-line parsing library by reading the assembly that
		/// defines Parser.
		/// </summary>
		public static Version CommandLineParserVersion => typeof(Parser).Assembly.GetName().Version;

		public static async Task<int> Main(string[] args) {
			// Logging is configured and the unhandled-exception handler is attached before any
			// mode is chosen, so failures during argument parsing or service start still get
			// logged and mapped to an exit code.
			Thread.CurrentThread.Name = ServiceName;
			LoggingHelpers.InitializeConfiguration();
			AppDomain.CurrentDomain.UnhandledException += AppDomainExceptionHandler;

			// Guess if first argument is invalid to decide interactive mode and show help
			if (IsRunningCommandLine(args)) {
				// running at CLI
				Logger.Debug("Start in UserInteractive mode");
				// The ExitCode enum is cast to int so that the process exit status is the enum's
				// numeric value.
				return (int)await RunCommandLine(args).ConfigureAwait(false);
			}

			Logger.Info("Start in Service mode (1)");
			return (int)await RunService(args).ConfigureAwait(false);
		}

		/// <summary>
		/// Returns true for command-line mode when any one condition holds: the OS is Unix or
		/// macOS, the first argument is --version or --help, a first argument exists and does not
		/// start with "-", or standard output is not redirected. For example, on Windows with no
		/// arguments and redirected output, firstCommandLineArg is null, and null?.StartsWith("-")
		/// == false evaluates to false, so the result is service mode.
		/// </summary>
		public static bool IsRunningCommandLine(string[] args) {
			string firstCommandLineArg = args.FirstOrDefault();
			return Environment.OSVersion.Platform is PlatformID.Unix or PlatformID.MacOSX ||
			       firstCommandLineArg is "--version" or "--help" || firstCommandLineArg?.StartsWith("-") == false ||
			       !System.Console.IsOutputRedirected;
		}

		protected static async Task<ExitCode> RunCommandLine(string[] args) {
			// A NotParsed result fails the "as Parsed<object>" cast and yields null. Parse errors
			// and the help text go to the console through HelpWriter, and the method then returns
			// ExitCode.Usage.
			BaseCommandLineOptions parsedArgs = (new Parser(config => {
				config.HelpWriter = System.Console.Out;
			}).ParseArguments<RunOptions, HostinfoOptions, ConfigOptions, InstallServiceOptions, StartServiceOptions
					, StopServiceOptions, UninstallServiceOptions, SetPinOptions, AutoUpdateOptions
					, VerifyBuildOptions, DisplayExitCodes, ImportIceProxyConfigOptions>(args) as Parsed<object>)
				?.Value as BaseCommandLineOptions;
			if (parsedArgs == null) {
				return ExitCode.Usage;
			}

			// Console logging is switched on only after parsing, because the Debug, Trace and
			// LogFile flags come from the parsed verb.
			LoggingHelpers.EnableConsoleLogging(parsedArgs.Debug, parsedArgs.Trace, parsedArgs.LogFile);

			IHostPlatform hostPlatform = HostPlatformFactory.GetHostPlatform(parsedArgs.HostPlatformOverride);
			// Check obfuscation for any command which is likely internal
			ObfuscationStatus? obfuscationStatus = null;
			if (parsedArgs is IValidateEnvironment) {
				// Make sure DLLs are loaded
				if (IXMEBEX.Fallback.PELRARIO.NORVEVO.cls_ScanController.EnsureLibraryLoads()) {
					Logger.Trace("IXMEBEX.Fallback.PELRARIO.NORVEVO loaded successfully");
				} else {
					Logger.Fatal("Cannot load IXMEBEX.Fallback.PELRARIO.NORVEVO!");
				}
				// loads assemblies for check, checks they're fully obfuscated
				obfuscationStatus = ObfuscationCheck.CheckAll(Logger, new DataConversion.TypeNameCheck(), new EngineObfuscationCheck(),
					new Monitoring.TypeNameObfuscationCheck(), new AuditExport.TypeNameCheck());

				// Throws rather than returning a status, so a failed guard stops the verb before
				// the switch below runs.
				PrinterAudit.IntegrityGuard
					.ThrowIfInvalid(); // make sure DLL's haven't been swapped - edge is active at this point
			}

			string configFile = parsedArgs?.ConfigFile;
			switch (parsedArgs) {
				case RunOptions runOptions: {
					// The completion source lets the async flow wait for Ctrl+C without polling.
					// TrySetResult makes repeated key presses harmless.
					var ctrlcPressed = new TaskCompletionSource<bool>();
					System.Console.CancelKeyPress += (sender, eventArgs) => {
						Logger.Warn("Ctrl+C pressed, shutting down..");
						// Setting Cancel keeps the runtime from killing the process at once, so
						// the engine gets its orderly shutdown below.
						eventArgs.Cancel = true;
						ctrlcPressed.TrySetResult(true);
					};

					Logger.Info($"Engine {EdgeEngine.Version} initializing..");
					Logger.Debug($"HostPlatform = {hostPlatform.OsPlatformName}");

					// The engine is given the assemblies of the SNMP scan runner factory and the
					// onsite scan factory.
					EdgeEngine engine = await EdgeEngine.StartAsync(hostPlatform, configFile, runOptions, new [] { typeof(Monitoring.SnmpScanRunnerFactory).Assembly
																												 , typeof(IXMEBEX.Edge.Engine.Scanning.OnsiteScanFactory).Assembly }).ConfigureAwait(false);

					System.Console.WriteLine("Press Ctrl+C to stop.");
					await ctrlcPressed.Task.ConfigureAwait(false);
					// The shutdown request carries a ten-second grace period and a Success exit
					// code.
					var shutdown = new EngineShutdown("Manually stopped", ExitCode.Success, TimeSpanExtensions.Seconds(10));
					engine.EndProcess(shutdown);

					// These lines run only if EndProcess returns control here, in which case the
					// run is reported as a shutdown failure.
					System.Console.WriteLine("Engine failed to terminate properly.");
					return ExitCode.UnhandledShutdownFailure;
				}
				case HostinfoOptions hostinfoOptions:
					Logger.Debug($"HostPlatform = {hostPlatform.OsPlatformName}");
					Logger.Info("Local host information:");
					IxmebexHostInfo hostInfo = LocalEnvironmentController.GetHostInfo(hostPlatform);
					LoggingHelpers.LogSerialized(Logger, hostInfo);
					Logger.Info("Local network information:");
					LoggingHelpers.LogSerialized(Logger, hostPlatform.GetNetworkInfo());

					if (hostinfoOptions.ShowPaths) {
						// The read-only config is disposed when the ShowPaths block ends. It may
						// be null, so the ?. accesses below are needed.
						using var activeConfig = await IxmebexConfigFile.LoadReadOnly(Logger, hostPlatform, configFile).ConfigureAwait(false);

						Logger.Info("Config Paths:");
						int counter = 1;
						RuntimeFilePath[] configFilePaths = hostPlatform.GetPreferredConfigFilePaths().ToArray();
						bool ConfigFilePathExists(RuntimeFilePath item) => File.Exists(item.FullPath);
						// Computed once before the loop, because it decides whether a missing path
						// is left blank or rated as a creation candidate.
						bool atLeastOneConfigFileExists = configFilePaths.Any(ConfigFilePathExists);
						Logger.Info("  Pri  Status     Path");
						Logger.Info("  ---  ---------  ----------------------- ");
						foreach (RuntimeFilePath file in configFilePaths) {
							// Precedence for each candidate path: "Active" if it is the loaded
							// config file, otherwise "Exists", otherwise blank when some other
							// candidate exists, otherwise "TryCreate" if its system directory
							// exists, otherwise "Unusable".
							string status = file.FullPath.Equals(activeConfig?.Filepath)
								? "Active"
								: File.Exists(file.FullPath)
									? "Exists"
									: atLeastOneConfigFileExists
										? ""
										: Directory.Exists(file.SystemDirectory)
											? "TryCreate"
											: "Unusable";
							// The alignment specifiers match the header. {counter++,3}
							// right-aligns the priority in three columns and {status,-9} left-pads
							// the status to nine characters.
							Logger.Info($"  {counter++,3}  {status,-9}  {file.FullPath}");
						}

						// A log folder set in the config replaces the candidate list. When none is
						// set, the preferred log paths derived from the active config's location
						// are listed instead.
						if (!string.IsNullOrWhiteSpace(activeConfig?.LogFolder)) {
							if (Directory.Exists(activeConfig.LogFolder)) {
								Logger.Info(
									$"Log Path specified in {Path.GetFileName(activeConfig.Filepath)}: {activeConfig.LogFolder}");
							} else {
								Logger.Error(
									$"Log Path specified in {Path.GetFileName(activeConfig.Filepath)} does not exist: {activeConfig.LogFolder}");
							}
						} else {
							Logger.Info("Log Paths:");
							counter = 1;
							RuntimePath[] logFilePath = hostPlatform.GetPreferredLogFilePaths(activeConfig?.Filepath).ToArray();
							bool LogFilePathExists(RuntimePath item) => Directory.Exists(item.FullPath);
							bool atLeastOneLogFileExists = logFilePath.Any(LogFilePathExists);
							Logger.Info("  Pri  Status     Path");
							Logger.Info("  ---  ---------  ----------------------- ");
							foreach (RuntimePath file in logFilePath) {
								// Same ranking as for the config files, but without an "Active"
								// state, since log paths are checked as directories.
								string status = Directory.Exists(file.FullPath)
									? "Exists"
									: atLeastOneLogFileExists
										? ""
										: Directory.Exists(file.SystemDirectory)
											? "TryCreate"
											: "Unusable";
								Logger.Info($"  {counter++,3}  {status,-9}  {file.FullPath}");
							}
						}
					}

					return ExitCode.Success;
				case ConfigOptions configOptions: {
					try {
						// The last argument is the negation of WriteTemplateOnly. In template-only
						// mode, GetConfigWrite is called at once so that a template file is
						// written even when no other option is given.
						using (var manager = new ConfigManager(hostPlatform, Logger, configFile, !configOptions.WriteTemplateOnly)) {
							if (configOptions.WriteTemplateOnly) {
								await manager.GetConfigWrite().ConfigureAwait(false);
							}

							// Steps run in a fixed order: JSON overrides, installer-derived
							// metadata, service install, then validation and display of the
							// resulting config. Each failing step returns its own exit code, so
							// later steps do not run.
							if (!string.IsNullOrWhiteSpace(configOptions.ConfigJson)) {
								try {
									Logger.Info("Applying specified configuration options");
									await (await manager.GetConfigWrite().ConfigureAwait(false))
										.Modify(configOptions.ConfigJson).ConfigureAwait(false);
								} catch (Exception exception) {
									Logger.Error($"Failed to set configuration: {exception.GetMessages()}");
									Logger.Debug(exception);
									return ExitCode.ConfigVerbSetFailed;
								}
							}

							try {
								ExtractMetadataResult result = null;
								if (!string.IsNullOrWhiteSpace(configOptions.InstallerExeName)) {
									Logger.Info($"Applying configuration for \"{configOptions.InstallerExeName}\"");
									result = ExtractMetadata(Logger, configOptions.InstallerExeName);
								}

								if (result != null) {
									IxmebexConfigFile writeableConfig = await manager.GetConfigWrite().ConfigureAwait(false);
									// Decides the channel before ApplyConfig writes it. A null
									// result leaves the stored channel unchanged.
									result.ReleaseChannel = GetReleaseChannelValue(writeableConfig.AutoUpdateReleaseChannel
										, result.ReleaseChannel, configOptions.PreserveReleaseChannel);

									Logger.Info(
										$"Applying configuration options: {LoggingHelpers.ToSerializedString(result, LoggingHelpers.SerializeMode.ShowNulls)}");

									await ApplyConfig(Logger, writeableConfig, result).ConfigureAwait(false);
								}
							} catch (Exception exception) when (exception is not IIxmebexFatalException) {
								Logger.Error($"Failed to apply configuration: {exception.GetMessages()}");
								Logger.Debug(exception);
								return ExitCode.ConfigVerbMetadataFailed;
							}

							if (configOptions.InstallService) {
								try {
									IxmebexConfigFile serviceConfig = await manager.GetConfigWrite().ConfigureAwait(false);
									ExitCode exitCode = hostPlatform.InstallService(serviceConfig.Filepath);
									if (exitCode != ExitCode.Success) {
										Logger.Fatal($"Service install failed with code {exitCode}");
										return ExitCode.InstallServiceFailed;
									}
								} catch (NotImplementedException) {
									Logger.Fatal("Service install support is not implemented on this platform");
									return ExitCode.InstallServiceNotImplemented;
								} catch (Exception exception) {
									Logger.Error($"Failed to install service: {exception.GetMessages()}");
									Logger.Debug(exception);
									return ExitCode.InstallServiceException;
								}
							}

							IxmebexConfigFile activeConfig = await manager.GetConfigRead().ConfigureAwait(false);
							if (!configOptions.WriteTemplateOnly) {
								// Edge ID validation is skipped in template-only mode.
								activeConfig.ValidateEdgeId(hostPlatform);
							}

							Logger.Info(activeConfig.Humanize());
						}
					} catch (Exception exception) when (exception is not IIxmebexFatalException) {
						Logger.Error($"Unhandled exception while applying configuration: {exception.GetMessages()}");
						Logger.Debug(exception);
						return ExitCode.ConfigVerbException;
					}

					// The start happens after the using block ends, so the config manager has been
					// disposed by the time the service starts.
					if (configOptions.StartService) {
						return StartService(hostPlatform);
					}

					return ExitCode.Success;
				}
				case InstallServiceOptions _: {
					// LoadOrCreate is used so that a service can be installed even when no config
					// file exists yet. The service is registered with the resolved file path.
					using (IxmebexConfigFile activeConfig = await IxmebexConfigFile
						.LoadOrCreate(Logger, hostPlatform, configFile, true).ConfigureAwait(false)) {
						try {
							ExitCode exitCode = hostPlatform.InstallService(activeConfig.Filepath);
							if (exitCode != ExitCode.Success) {
								// A non-success install code is only logged here, and the start
								// below is still attempted.
								Logger.Fatal($"Service install failed with code {exitCode}");
							}
						} catch (NotImplementedException) {
							Logger.Fatal("Service install support is not implemented on this platform");
							return ExitCode.InstallServiceNotImplemented;
						}
					}

					return StartService(hostPlatform);
				}
				case StartServiceOptions startServiceOptions:
					return StartService(hostPlatform, startServiceOptions.ProcessTimeout);
				case StopServiceOptions stopServiceOptions:
					try {
						ExitCode exitCode = stopServiceOptions.ProcessTimeout.HasValue
							? hostPlatform.StopService(stopServiceOptions.ProcessTimeout.Value)
							: hostPlatform.StopService(120000);
						return exitCode;
					} catch (NotImplementedException) {
						Logger.Fatal("Service stop support is not implemented on this platform");
						return ExitCode.StopServiceNotImplemented;
					} catch (Exception exception) {
						Logger.Fatal($"Service stop failed: {exception.GetMessages()}");
						return ExitCode.StopServiceException;
					}
				case UninstallServiceOptions uninstallServiceOptions:
					try {
						// The service is stopped before it is uninstalled. A failed stop returns
						// the stop's code and skips the uninstall.
						ExitCode exitCode = hostPlatform.StopService(120000);
						if (exitCode != ExitCode.Success) {
							return exitCode;
						}

						return hostPlatform.UninstallService(uninstallServiceOptions.RemoveConfigFile, uninstallServiceOptions.ConfigFile);
					} catch (NotImplementedException) {
						Logger.Fatal("Service uninstall support is not implemented on this platform");
						return ExitCode.UninstallServiceNotImplemented;
					} catch (Exception exception) {
						Logger.Fatal($"Service uninstall failed: {exception.GetMessages()}");
						return ExitCode.UninstallServiceException;
					}
				case SetPinOptions setPinOptions: {
					// The PIN argument is passed through the same metadata extraction as an
					// installer name. The verb counts as empty only when neither a PIN nor a
					// server URL is found.
					ExtractMetadataResult result = ExtractMetadata(Logger, setPinOptions.ActivationPin);
					if (result == null || (string.IsNullOrWhiteSpace(result.Pin) &&
					                       string.IsNullOrWhiteSpace(result.ServerUrl))) {
						Logger.Info($"No activation PIN or server URL found in \"{setPinOptions.ActivationPin}\"");
						return ExitCode.SetPinNoMetadata;
					}

					using (IxmebexConfigFile activeConfig = await IxmebexConfigFile
						.LoadOrCreate(Logger, hostPlatform, configFile, true).ConfigureAwait(false)) {
						// ApplyConfig returns the result of Modify, so false here means the config
						// write did not succeed.
						if (!await ApplyConfig(Logger, activeConfig, result).ConfigureAwait(false)) {
							Logger.Fatal("Failed to write config file");
							return ExitCode.SetPinConfigWriteFailed;
						}
					}

					return ExitCode.Success;
				}
				case AutoUpdateOptions autoUpdateOptions: {
					// The running state is recorded first, so the service is restarted only if it
					// was running before the update.
					bool wasServiceInstalledAndRunning = hostPlatform.IsServiceInstalledAndRunning();
					if (wasServiceInstalledAndRunning) {
						ExitCode exitCode = hostPlatform.StopService(120000);
						if (exitCode != ExitCode.Success) {
							return exitCode;
						}
					}

					try {
						using (IxmebexConfigFile activeConfig = await IxmebexConfigFile
							.LoadOrCreate(Logger, hostPlatform, configFile, true).ConfigureAwait(false)) {
							var httpClient = WebClientFactory.CreateHttpClient(CancellationToken.None, activeConfig);
							var messageBus = new MessageBus();
							// The subscriber only logs expected-shutdown notices. A null message
							// is ignored.
							messageBus.Subscribe<ExpectedShutdownReason>(shutdown => {
								if (shutdown != null) {
									Logger.Info($"Expecting shutdown for {shutdown.Reason} by {shutdown.Expiry}");
								}
							});
							// Command-line options, the config file and the defaults are combined
							// into one effective config, which the TLS setup and the update
							// controller read.
							EffectiveIxmebexConfig effectiveConfig = new EffectiveIxmebexConfig(autoUpdateOptions, activeConfig
								, new DefaultIxmebexConfig());

							TlsHelper.SetProtocols(effectiveConfig, Logger);
							var updateHelper = new AutoUpdateController(ApplicationExitingToken.None, effectiveConfig
								, activeConfig, hostPlatform, httpClient, messageBus);
							if (!autoUpdateOptions.ForceUpdateUrl.IsNullOrWhiteSpace()) {
								// The version is taken from the first dotted number sequence in
								// the URL. For a URL ending in pkg-4.5.6.zip, the capture is
								// "4.5.6". With no match, the fallback is "0.1". The channel
								// defaults to BetaProduction when none is given.
								var version = new AutoUpdateController.AvailableVersion {
									Url = new Uri(autoUpdateOptions.ForceUpdateUrl)
									, ReleaseChannel = autoUpdateOptions.AutoUpdateReleaseChannel ?? ReleaseChannel.BetaProduction
									, Version = Version.Parse(autoUpdateOptions.ForceUpdateUrl.IfRegexMatch("(\\d+(?:\\.\\d+)+)"
										, (s, match) => match.Groups[1].Value, "0.1"))
								};

								Logger.Info($"Forced update using specified URL: {version.Url}");
								Logger.Debug($"HostPlatform = {hostPlatform.OsPlatformName}");
								updateHelper.InstallUpdate(version).Wait();
							} else if (autoUpdateOptions.CheckOnly) {
								Logger.Info("Checking for update only (will not be installed)");
								updateHelper.CheckForUpdate().Wait();
							} else {
								updateHelper.CheckAndInstallUpdate(autoUpdateOptions.SkipValidation).Wait();
							}
						}
					} catch {
						if (wasServiceInstalledAndRunning) {
							StartService(hostPlatform);
						}
						throw;
					}

					if (wasServiceInstalledAndRunning) {
						// The restart uses 60000, half of the value given to the stop above.
						ExitCode exitCode = hostPlatform.StartService(60000);
						if (exitCode != ExitCode.Success) {
							return exitCode;
						}
					}

					return ExitCode.Success;
				}
				case VerifyBuildOptions verifyBuildOptions: {
					// Writes build-server service messages that report the stored check status as
					// a single test, so a build pipeline can read the result from the console.
					System.Console.WriteLine("##teamcity[testStarted name='ObfuscationCheck']");
					System.Console.WriteLine($"##teamcity[testStdOut name='ObfuscationCheck' out='Overall obfuscation status: {obfuscationStatus}']");
					if (obfuscationStatus != ObfuscationStatus.ObfuscationOk) {
						System.Console.WriteLine($"##teamcity[testFailed name='ObfuscationCheck' message='{obfuscationStatus}']");
					}
					System.Console.WriteLine("##teamcity[testFinished name='ObfuscationCheck']");
					// A null status, as happens when the environment check did not run, counts as
					// a failure just like a non-OK status.
					return obfuscationStatus != null && obfuscationStatus.Value == ObfuscationStatus.ObfuscationOk ? ExitCode.Success : ExitCode.VerifyBuildObfuscationFailed;
				}
				case DisplayExitCodes displayExitCodesOptions: {
					Type enumType = typeof(ExitCode);
					// The optional tab-separated file is created or truncated. With no file name,
					// the writer is null and only the console gets output.
					using var outputWriter = !string.IsNullOrWhiteSpace(displayExitCodesOptions.OutputTabSeparatedFile)
						? new StreamWriter(File.Open(displayExitCodesOptions.OutputTabSeparatedFile
							, FileMode.Create, FileAccess.Write))
						: null;
					if (outputWriter != null) {
						outputWriter.WriteLine("Exit Code (int)\tExit Code (Hex)\tInternal Name\tDescription");
					}
					System.Console.WriteLine(" Exit Code  Description");
					System.Console.WriteLine("----------  -------------------");
					foreach (string name in Enum.GetNames(enumType)) {
						FieldInfo info = enumType.GetField(name);
						int value = (int)info.GetValue(null);
						// Members without a DescriptionAttribute are skipped in both outputs.
						string desc = info.GetCustomAttribute<DescriptionAttribute>()?.Description;
						if (desc != null) {
							// The number is shown in decimal and as two-digit hex. For example, 10
							// prints as " 10 (0x0A)".
							System.Console.WriteLine($"{value,3} (0x{value:X2})  {desc} ({info.Name})");
							outputWriter?.WriteLine($"{value}\t0x{value:X2}\t{info.Name}\t{desc}");
						}
					}
					
					if (outputWriter != null) {
						Logger.Warn($"Output written to {displayExitCodesOptions.OutputTabSeparatedFile}");
					}
					return ExitCode.Success;
				}
				case ImportIceProxyConfigOptions options: {
					try {
						using (var manager = new ConfigManager(hostPlatform, Logger, configFile, true)) {
							var writeableConfig = await manager.GetConfigWrite();
							await ApplyIceImportedProxy(writeableConfig, hostPlatform.ReadIceProxyConfig(options.Key));
						}
						Logger.Info("Successfully imported and applied proxy settings if compatible with PRIVILIX IXMEBEX.");
						return ExitCode.Success;
					} catch (NotImplementedException e) {
						Logger.Info($"This operation is not supported on this operating system({hostPlatform.OsPlatformName}).");
						Logger.Debug(e);
						return ExitCode.Success;
					} catch (Exception e) {
						Logger.Error($"Failed to read or write ICE proxy settings: {e.GetBaseException().Message}");
						Logger.Debug(e);
						return ExitCode.ImportIceProxyFailed;
					}
				}
			}

			return ExitCode.Usage;
		}

		protected static Task<ExitCode> RunService(string[] args) {
			// ServiceBase.Run blocks until the service stops. The returned code is used only after
			// that, as the process exit status.
			ServiceBase.Run(new EdgeService(args));
			return Task.FromResult(ExitCode.InternalSoftware);
		}

		protected static ExitCode StartService(IHostPlatform hostPlatform, int? processTimeout = null) {
			try {
				// When no timeout is given, 60000 is used.
				return processTimeout.HasValue ? hostPlatform.StartService(processTimeout.Value) : hostPlatform.StartService(60000);
			} catch (NotImplementedException) {
				Logger.Fatal("Service start support is not implemented on this platform");
				return ExitCode.StartServiceNotImplemented;
			} catch (Exception exception) {
				Exception exceptionBase = exception.GetBaseException();
				Logger.Error("Failed to start service: " + exceptionBase.Message);
				Logger.Debug(exceptionBase);
				return ExitCode.StartServiceException;
			}
		}

		public static ExtractMetadataResult ExtractMetadata(ILogger log, string input) {
			// log.Info is passed as the callback, so the helper's progress messages go to the
			// caller's logger.
			return InstallerHelper.ExtractMetadata(input, log.Info);
		}

		public static Task<bool> ApplyConfig(ILogger log, IIxmebexConfigFile ixmebexConfig
			, ExtractMetadataResult extractionResult) {
			// All fields are changed in one Modify call. The PIN and server URL are set only when
			// they are non-blank, and the channel only when it has a value, so a null channel from
			// GetReleaseChannelValue leaves the stored channel unchanged.
			return ixmebexConfig.Modify(c => {
				if (!string.IsNullOrWhiteSpace(extractionResult?.Pin)) {
					c.Pin = extractionResult.Pin;
					log.Info("Activation PIN set to " + extractionResult.Pin);
				}

				if (!string.IsNullOrWhiteSpace(extractionResult?.ServerUrl)) {
					c.Server = extractionResult.ServerUrl;
					log.Info("Server URL set to " + extractionResult.ServerUrl);
				}

				if (extractionResult.ReleaseChannel.HasValue) {
					c.AutoUpdateReleaseChannel = extractionResult.ReleaseChannel.Value;
					log.Info($"Release channel set to {extractionResult.ReleaseChannel}");
				}
			});
		}

		public static async Task ApplyIceImportedProxy(IxmebexConfigFile writeableConfig, IceProxyConfig iceProxyConfig) {
			// For logged-on-user and named proxy types, the proxy address is written. For an
			// auto-config URL, only the credentials are copied. Other types leave the config
			// unchanged.
			switch (iceProxyConfig.ProxyType) {
				case ICEProxyType.iceptLoggedOnUser:
				case ICEProxyType.iceptNamed:
					await writeableConfig.Modify(x => {
						x.ProxyServer = iceProxyConfig.ProxyAddress;
					}).ConfigureAwait(false);
					if (iceProxyConfig.ProxyAuthenticate) {
						if (TryParseDomain(iceProxyConfig.ProxyLogin, out string parsedDomain, out string parsedUsername)) {
							await writeableConfig.Modify(x => {
								x.ProxyUser = parsedUsername;
								x.ProxyUserDomain = parsedDomain;
								x.ProxyUserPassword = iceProxyConfig.ProxyPassword;
							}).ConfigureAwait(false);
						} else {
							await writeableConfig.Modify(x => {
								x.ProxyUser = iceProxyConfig.ProxyLogin;
								x.ProxyUserPassword = iceProxyConfig.ProxyPassword;
							}).ConfigureAwait(false);
						}
					}

					break;
				case ICEProxyType.iceptAutoConfigUrl:
					if (iceProxyConfig.ProxyAuthenticate) {
						if (TryParseDomain(iceProxyConfig.ProxyLogin, out string parsedDomain, out string parsedUsername)) {
							await writeableConfig.Modify(x => {
								x.ProxyUser = parsedUsername;
								x.ProxyUserDomain = parsedDomain;
								x.ProxyUserPassword = iceProxyConfig.ProxyPassword;
							}).ConfigureAwait(false);
						} else {
							await writeableConfig.Modify(x => {
								x.ProxyUser = iceProxyConfig.ProxyLogin;

								x.ProxyUserPassword = iceProxyConfig.ProxyPassword;
							}).ConfigureAwait(false);
						}
					}

					break;
			}
		}

		/// <summary>
		/// With preserveExisting, returns null so the stored channel is kept. A current
		/// non-Production channel with a null or Production target yields Production, so the stored
		/// value is actually overwritten. For example, (Beta, null, false) gives Production, (Beta,
		/// Beta, false) gives Beta, and (null, null, false) gives null.
		/// </summary>
		public static ReleaseChannel? GetReleaseChannelValue(ReleaseChannel? currentReleaseChannel, ReleaseChannel? targetReleaseChannel
			, bool preserveExisting) {
			if (preserveExisting) {
				return null;
			}

			if (currentReleaseChannel != null && currentReleaseChannel != ReleaseChannel.Production &&
			    (targetReleaseChannel == null || targetReleaseChannel == ReleaseChannel.Production)) {
				return ReleaseChannel.Production;
			}

			return targetReleaseChannel;
		}

		protected static void AppDomainExceptionHandler(object sender, UnhandledExceptionEventArgs eventArgs) {
			if (!eventArgs.IsTerminating) {
				Logger.Warn("Unhandled exception is flagged as non-terminating, but terminating anyway");
			}

			// A fatal exception exits with its own ExitCode. Any other Exception exits with
			// InternalSoftware. A thrown non-Exception object is only logged.
			switch (eventArgs.ExceptionObject) {
				case IIxmebexFatalException exception:
					Logger.Fatal($"Exiting {exception.ExitCode.ToDisplayString()}: {exception.Message}");
					Environment.Exit((int)exception.ExitCode);
					return;
				case Exception exception:
					Logger.Fatal($"Unhandled exception: {exception.GetMessages()}\n{exception}");
					Environment.Exit((int)ExitCode.InternalSoftware);
					return;
				default:
					Logger.Fatal($"Unhandled error: {eventArgs.ExceptionObject}");
					break;
			}
		}

		public static bool TryParseDomain(string rawUsername, out string domain, out string username) {
			// Windows
			domain = null;
			username = null;

			if (rawUsername.IsNullOrWhiteSpace()) {
				return false;
			}

			int pos = rawUsername.IndexOf(@"\");
			if (pos > 0) {
				domain = rawUsername.Substring(0, pos);
				username = rawUsername.Substring(pos + 1);
				return true;
			}

			return false;
		}
	}
}

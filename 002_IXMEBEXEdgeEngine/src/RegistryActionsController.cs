/*
 * Runs expected actions that arrive on the message bus and reports their progress back to the
 * registry. A background loop moves each queued action through its states. A Pending action
 * becomes Acknowledged. An Acknowledged action is reported, marked InProgress and executed. Its
 * result is Completed, Error or RestartPending, and Completed or Error actions are reported and
 * then dropped. When the queue reports it is ready to restart, the remaining actions are written
 * to the config file's RegistryPendingActions and a service restart is requested. On the next
 * start they are read back, and the stored entry is cleared. A factory reset rewrites the config
 * from a built-in template but keeps a small set of tracked settings.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers.Dns;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using IXMEBEX.Edge.Engine.RegistryActions;
using NLog;

namespace IXMEBEX.Edge.Engine
{
    public class RegistryActionsController : BaseController
    {
        private readonly IHostPlatform _hostPlatform;
        private readonly GlobalStatus _globalStatus;
        /// <summary>
        /// Shared by the bus callback (AddAction) and the background loop, keyed by action ID; the
        /// loop only ever sees actions through this collection.
        /// </summary>
        private readonly ExpectedActionCollection _queuedActions = new ExpectedActionCollection();
        /// <summary>
        /// Splits on any run of whitespace, commas or semicolons, so "a, b;c" yields the three
        /// tokens "a", "b" and "c".
        /// </summary>
        private static readonly Regex _actionIdStringDelimiter = new Regex(@"[\s,;]+");
        /// <summary>
        /// Matches tokens such as "restart[12].pending", giving type "restart", id "12" and status
        /// "pending". The match is not anchored, so extra text around a valid token is ignored.
        /// </summary>
        private static readonly Regex _actionStringMatch = new Regex(@"(?<type>[a-z]+)\[(?<id>\d+)\]\.(?<status>[a-z]+)",
                                                                    RegexOptions.IgnoreCase);

        public RegistryActionsController(ApplicationExitingToken applicationExitingToken, MessageBus bus,
                                         IxmebexDnsProtocol ixmebexDnsProtocol, IHostPlatform hostPlatform,
                                         IIxmebexConfigFile configFile, GlobalStatus globalStatus)
            : base(applicationExitingToken, bus)
        {
            IxmebexConfigurationFile = configFile;
            IxmebexDnsProtocol = ixmebexDnsProtocol;
            _hostPlatform = hostPlatform;
            _globalStatus = globalStatus;

            // Every ExpectedAction published on the bus goes straight into the queue; AddAction
            // throws when the queue refuses it, for example for an ID it already holds.
            bus.Subscribe<ExpectedAction>(AddAction);
            Logger.Debug(() => "Starting up");
        }

        public override string LoggerName
        {
            get { return "RegistryActions"; }
        }

        protected IxmebexDnsProtocol IxmebexDnsProtocol { get; }
        protected IIxmebexConfigFile IxmebexConfigurationFile { get; }

        protected override Task StartInternal()
        {
            // StartInternal returns a completed task at once; all the work happens in this named
            // background task.
            RunTask("ExpectedActions", async () =>
            {
                Logger.Debug(() => $"RunTask(\"ExpectedActions\") globalStatus: {_globalStatus}, !_globalStatus.BackgroundTasksStarted && !ApplicationExiting.IsCancellationRequested = {!_globalStatus.BackgroundTasksStarted && !ApplicationExiting.IsCancellationRequested}");
                // Polls every five seconds until the other background tasks report started.
                // Cancelling the exit token during the delay throws out of the delegate instead of
                // reaching the return below.
                while (!_globalStatus.BackgroundTasksStarted && !ApplicationExiting.IsCancellationRequested)
                {
                    Logger.Debug(() => "Waiting for all background tasks to start");
                    await Task.Delay(5000, ApplicationExiting).ConfigureAwait(false);
                }
                if (ApplicationExiting.IsCancellationRequested) return;

                try
                {
                    // Persisted actions are loaded before the first pass so that actions from
                    // before a restart get reported. A load failure is only logged and the loop
                    // still starts.
                    await LoadPersistedActionsAsync().ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    Logger.Error("Error while loading persisted actions from config. " + ex.Message);
                    Logger.Debug(() => ex.StackTrace);
                }

                try
                {
                    while (!ApplicationExiting.IsCancellationRequested)
                    {
                        try
                        {
                            Logger.Debug(() => "Checking for actions");
                            // Iterates a key snapshot; an ID in it may already be gone, which is
                            // why TryGet can fail and the entry is skipped.
                            foreach (var actionId in _queuedActions.GetAllKeys())
                            {
                                ExpectedAction action;
                                if (!_queuedActions.TryGet(actionId, out action))
                                {
                                    Logger.Error($"Unable to retrieve action with ID[{actionId}] from queue");
                                    continue;
                                }

                                // Each pass moves an action at most one step. For example, a new
                                // Pending Restart becomes Acknowledged on one pass. On the next
                                // pass it is reported as Acknowledged, set to InProgress and
                                // executed, which leaves it RestartPending.
                                switch (action.Status)
                                {
                                    case ExpectedActionStatus.Pending:
                                        _queuedActions.TryModify(actionId, act => act.Status = ExpectedActionStatus.Acknowledged);
                                        break;
                                    case ExpectedActionStatus.Acknowledged:
                                        // The registry hears "Acknowledged" before execution
                                        // starts; reporting failures are swallowed inside
                                        // UpdateRegistryStatusAsync, so execution goes ahead
                                        // regardless.
                                        await UpdateRegistryStatusAsync(actionId, action.Status);
                                        ExpectedActionStatus newStatus;
                                        // Set before execution so that, if the process restarts
                                        // mid-run and the list is persisted, the InProgress status
                                        // loads back as Error.
                                        _queuedActions.TryModify(actionId, act => act.Status = ExpectedActionStatus.InProgress);
                                        // The continuation turns a fault, a cancellation or an
                                        // Error result into Error and stores the final status.
                                        // Because it takes ApplicationExiting, the continuation
                                        // itself can be cancelled, and awaiting it then throws
                                        // into the inner catch below.
                                        await ExecuteAction(action).ContinueWith(r =>
                                        {
                                            // Short-circuit order matters: r.Result is only read
                                            // once the task is known to be neither faulted nor
                                            // cancelled, where reading it would throw.
                                            if (r.IsFaulted || r.IsCanceled || r.Result == ExpectedActionStatus.Error)
                                            {
                                                var s = "Unknown failure";
                                                // Prefers the innermost exception's message;
                                                // cancellation without an exception gets its own
                                                // text.
                                                if (r.Exception != null)
                                                    s = r.Exception.GetBaseException().Message;
                                                else if (r.IsCanceled)
                                                    s = "Execute canceled";
                                                Logger.Warn($"Failed to execute {action}: {s}");
                                                newStatus = ExpectedActionStatus.Error;
                                            }
                                            else
                                            {
                                                newStatus = r.Result;
                                            }

                                            _queuedActions.TryModify(actionId, act => act.Status = newStatus);
                                        }, ApplicationExiting).ConfigureAwait(false);
                                        break;
                                    case ExpectedActionStatus.Completed:
                                    case ExpectedActionStatus.Error:
                                        // Both final states are reported and then removed in the
                                        // same pass, so a failed report still leads to removal.
                                        await UpdateRegistryStatusAsync(actionId, action.Status);
                                        RemoveAction(actionId, action);
                                        break;
                                    // RestartPending actions wait for the restart below, and
                                    // InProgress actions are still being handled, so neither is
                                    // touched here.
                                    case ExpectedActionStatus.RestartPending:
                                    case ExpectedActionStatus.InProgress:
                                        break;
                                    default:
                                        Logger.Error($"Unexpected action type Action[{action}]");
                                        break;
                                }
                            }

                            // The remaining keys are persisted before the restart so their
                            // statuses survive it. The break ends the loop so no further pass runs
                            // against a service that is going down.
                            if (_queuedActions.ReadyToRestart)
                            {
                                await PersistActionsAsync(_queuedActions.GetAllKeys()).ConfigureAwait(false);
                                Logger.Info("Triggering restart to complete requested actions.");
                                _hostPlatform.RestartService(120000);
                                break;
                            }

                            // Sleeps until the collection signals a change or the exit token is
                            // cancelled, instead of spinning over an unchanged queue.
                            await _queuedActions.WaitAsync(ApplicationExiting).ConfigureAwait(false);
                        }
                        catch (Exception ex)
                        {
                            var e = ex.GetBaseException();
                            Logger.Error($"{nameof(StartInternal)} stopped unexpectedly: {e.Message}");
                            Logger.Debug(() => $"{nameof(StartInternal)} stopped unexpectedly: {e}");
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.Error(ex);
                }
            });
            return Task.FromResult(true);
        }

        /// <summary>
        /// A failed removal is only logged, so an action that cannot be removed stays in the queue
        /// and is seen again on the next pass.
        /// </summary>
        private void RemoveAction(int actionId, ExpectedAction action)
        {
            if (_queuedActions.TryRemove(actionId))
                Logger.Debug(() => $"Removed Action[{action}] from queue");
            else
                Logger.Error($"Unable to remove Action[{action}] from queue");
        }

        /// <summary>
        /// Bus handler; the exception reaches whatever invoked the subscription, not the background
        /// loop.
        /// </summary>
        protected void AddAction(ExpectedAction action)
        {
            if (!_queuedActions.TryAdd(action))
                throw new Exception($"Unable to add {action} to queue");
        }

        /// <summary>
        /// Maps the action type to a status and returns an already completed task. Restart does no
        /// work here; it only returns RestartPending, so the action waits for the loop's restart.
        /// Factory reset runs on the thread pool and is blocked on until it finishes. Any other
        /// type yields Error.
        /// </summary>
        private Task<ExpectedActionStatus> ExecuteAction(ExpectedAction action)
        {
            Logger.Info($"{nameof(ExecuteAction)} Action[{action}]");
            ExpectedActionStatus result;
            switch (action.Type)
            {
                case ExpectedActionType.Restart:
                    result = ExpectedActionStatus.RestartPending;
                    break;
                case ExpectedActionType.FactoryReset:
                    result = Task.Run(() => ExecuteFactoryResetActionAsync(action)).GetAwaiter().GetResult();
                    break;
                default:
                    result = ExpectedActionStatus.Error;
                    Logger.Error($"{nameof(ExecuteAction)} unkown action type: {action.Type}");
                    break;
            }
            return Task.FromResult(result);
        }

        /// <summary>
        /// A config file that cannot be written is an Error before anything is touched. Success
        /// returns RestartPending, which LoadPersistedActionsAsync turns into Completed after the
        /// restart.
        /// </summary>
        private async Task<ExpectedActionStatus> ExecuteFactoryResetActionAsync(ExpectedAction action)
        {
            if (IxmebexConfigurationFile.IsWritable() == false)
            {
                Logger.Error($"{nameof(ExecuteAction)} Action[{action}] Config file is not writable, so cannot persist requested actions.");
                return ExpectedActionStatus.Error;
            }
            try
            {
                Logger.Info($"{nameof(ExecuteAction)} Action[{action}] - will reset the configuration file");
                await ResetConfigFile(action).ConfigureAwait(false);
                return ExpectedActionStatus.RestartPending;
            }
            catch (Exception ex)
            {
                var e = ex.GetBaseException();
                Logger.Error(Logger.IsDebugEnabled ? $"{nameof(ExecuteAction)} Action[{action}] - {e}" : $"{nameof(ExecuteAction)} Action[{action}] - {e.Message}");
                return ExpectedActionStatus.Error;
            }
        }

        /// <summary>
        /// Builds a default Hjson template. Each public property of IIxmebexConfig outside the
        /// tracked list is either set from the template or removed from the config. A value that is
        /// present but fails to parse is logged and left as it is.
        /// </summary>
        private async Task ResetConfigFile(ExpectedAction action)
        {
            var defaultUntrackedSettings = (
                "// PRIVILIX IXMEBEX client configuration file \r\n//\r\n// " +
                "Note: this file is in HJSON-format. Comments are preceded by //\r\n\r\n//====== LOGGING CONFIGURATION ========\r\n\r\n" +
                "// Path to log files \r\nLogPath: \"\"\r\n\r\n" +
                "// Interval (in seconds) to write monitoring stats to log file. 0 to disable.\r\n//LogStatsInterval: 300\r\n\r\n" +
                "// Memory logging: true/false\r\n// MemoryLogging:  false\r\n\r\n" +
                "// Debug logging: true/false\r\nDebug: false\r\n//Trace: false\r\n\r\n" +
                "//====== LOCAL WEB INTERFACE ==========\r\n\r\n// Pulse can optionally run a local micro web server that \r\n" +
                "// has an interface allowing viewing current status.\r\n// \r\n// " +
                "This server binds to all local interfaces, so is accessible from \r\n" +
                "// http://localhost:{LocalWebPort} or from any system on the local\r\n// " +
                "network, IF the system's firewall rules allow it (or the firewall \r\n// is turned off). \r\n\r\n" +
                "// WARNING: As of Version 1.0 -- which is the version running \r\n// " +
                "when this configuration was created -- there is not currently any \r\n" +
                "// authentication on this server. If you are concerned about access to this \r\n" +
                "// interface, you must restrict access via your system firewall or turn off\r\n" +
                "// the interface. \r\n" +
                "// Also note this configuration file is not re-written on upgrades, so this notice may \r\n" +
                "// be out of data and have changed in the current version. \r\n\r\n" +
                "// Port for local web server interface to listen on. \r\n" +
                "// This can also be set to 'auto' to automatically pick a port, or 'off' to \r\n" +
                "// disable completely. \r\nLocalWebPort: 31816\r\n\r\n" +
                "//====== PROXY CONFIGURATION ==========\r\n\r\n// By default, PRIVILIX IXMEBEX auto-detects proxy settings from the OS.\r\n" +
                "// It is also possible to explicitly specify proxy settings to use, below.\r\n\r\n" +
                "// Address of explicitly-specified proxy server.\r\n//ProxyServer: http://192.168.1.1\r\n\r\n" +
                "// User used for authentication. Only used if ProxyServer is set. " +
                "If not set, default credentials are used.\r\n//ProxyUser: username\r\n" +
                "// Password for ProxyUser. Required if ProxyUser is set.\r\n//ProxyUserPassword: secret\r\n" +
                "// Domain for ProxyUser. Optional, but only used if ProxyUser is set.\r\n//ProxyUserDomain: MYDOMAIN\r\n\r\n" +
                "//====== AUTO UPDATES =================\r\n\r\n// Channel used for auto updates: one of GA, Beta, Dev\r\n" +
                "//AutoUpdateReleaseChannel: GA\r\n\r\n\r\n" +
                "//====== ACTIVATION INFORMATION =======\r\n\r\n// Activation PIN\r\nPin: \"\"\r\n" +
                "// Shared Key used for authentication (set automatically, " +
                "and only populated for an activated IXMEBEX)\r\nSharedKey: \"\"\r\n\r\n" +
                "// EdgeId is read-only, and automatically added here for reference purposes only " +
                "(it cannot be modified directly).\r\n// " +
                "Note that EdgeId is a hashed value of Seed (below) and a hardware fingerprint, " +
                "used as a \r\n// globally-unique identifier.\r\nEdgeId: \"\"\r\n" +
                "// Seed is generated randomly when the config file is first created, " +
                "and is used to generate EdgeId.\r\n" +
                "// WARNING: You should not modify this value. " +
                "If the IXMEBEX is activated, modifying this value will break activation!\r\nSeed: \"\"\r\n\r\n" +
                "//====== Communication settings =======\r\n\r\n" +
                "// Server connection timeout, in milliseconds. \r\n//HubConnectionTimeout: 30000\r\n\r\n" +
                "// Interval between registration heartbeat, in minutes. \r\n//RegistrationInterval: 30\r\n\r\n" +
                "// DNS lookup timeout, in milliseconds.\r\n//DnsTimeout: 10000\r\n\r\n" +
                "// Snmp timeout in milliseconds. \r\n//SnmpTimeout: 10000\r\n\r\n" +
                "// Snmp retry attempts for timed-out requests. \r\n//SnmpRetries: 2\r\n\r\n" +
                "// Max concurrent SNMP requests. \r\n//SnmpMaxConcurrent: 100\r\n\r\n" +
                "// Max concurrent SNMP requests per IP.\r\n//SnmpMaxPerTarget: 1\r\n\r\n" +
                "// Maximum number of scans that can be in progress at any given time\r\n" +
                "// MaxScansInProgress:  200\r\n\r\n" +
                "//====== OTHER CONFIGURATION ==========\r\n"
            );

            // The template is parsed once; a setting that only appears inside a // comment line of
            // it is not an Hjson key.
            var hjsonSettings = new HjsonConfig(defaultUntrackedSettings);
            var propertiesToModify = new Dictionary<string, object>();
            var propertiesToRemove = new List<string>();
            // These four settings are never touched by the reset, so registration details,
            // identity and the pending-action list survive it.
            var trackedSettings = new List<string> {
                nameof(IIxmebexConfig.RegistrationServer),
                nameof(IIxmebexConfig.EdgeId),
                nameof(IIxmebexConfig.Seed),
                nameof(IIxmebexConfig.RegistryPendingActions)
            };

            foreach (var prop in typeof(IIxmebexConfig).GetProperties(BindingFlags.Instance | BindingFlags.Public))
            {
                var currentType = prop.PropertyType;
                if (!trackedSettings.Contains(prop.Name))
                {
                    // A property counts as present only when it has both a key and a string value
                    // in the template; otherwise it is scheduled for removal from the config.
                    if (hjsonSettings.GetKey(prop.Name) != null && hjsonSettings.GetString(prop.Name) != null)
                    {
                        try
                        {
                            // A parse failure is logged and the property goes into neither list,
                            // so its current value stays.
                            var parsedValue = ParseConfigPropertyValue(hjsonSettings, prop, currentType);
                            propertiesToModify.Add(prop.Name, parsedValue);
                            Logger.Debug($"{nameof(ExecuteAction)} Action[{action}] - will modify config property: {prop.Name}");
                        }
                        catch (Exception ex)
                        {
                            Logger.Error($"{nameof(ExecuteAction)} Action[{action}] - Error parsing property '{prop.Name}': {ex.Message}");
                        }
                    }
                    else
                    {
                        propertiesToRemove.Add(prop.Name);
                        Logger.Debug($"{nameof(ExecuteAction)} Action[{action}] - will remove config property: {prop.Name}");
                    }
                }
            }

            // The cast to the concrete IxmebexConfigFile throws InvalidCastException if a
            // different IIxmebexConfigFile is injected; that exception is caught in
            // ExecuteFactoryResetActionAsync and becomes Error.
            await ((IxmebexConfigFile)IxmebexConfigurationFile).Modify((ps) =>
            {
                // Properties are looked up by name on the runtime type of ps; names it lacks or
                // cannot write are skipped silently.
                foreach (var pair in propertiesToModify)
                {
                    var p = ps.GetType().GetProperty(pair.Key);
                    if (p != null && p.CanWrite)
                    {
                        try
                        {
                            // A value of the wrong type, such as the raw string returned by
                            // ParseConfigPropertyValue for an unhandled type, makes SetValue
                            // throw; that is only logged, and the remaining properties are still
                            // set.
                            p.SetValue(ps, pair.Value);
                        }
                        catch (Exception ex)
                        {
                            Logger.Error($"{nameof(ExecuteAction)} Action[{action}] - Failed to set property '{p.Name}': {ex.Message}");
                        }
                    }
                }
                // Removals run after all sets, and they also require a writable property of that
                // name on ps.
                foreach (var propName in propertiesToRemove)
                {
                    var p = ps.GetType().GetProperty(propName);
                    if (p != null && p.CanWrite)
                    {
                        ps.RemoveFromConfig(p.Name);
                    }
                }
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// Parses the persisted action list. Any token that fails the regex or an int or enum parse
        /// is silently dropped. For example, "Restart[3].RestartPending; junk" yields only action 3
        /// with status RestartPending. The result is lazy, so each enumeration parses again and
        /// creates new action objects.
        /// </summary>
        internal static IEnumerable<ExpectedAction> SplitActionList(string delimitedString)
        {
            return _actionIdStringDelimiter.Split(delimitedString)
                                          .Where(x => !string.IsNullOrWhiteSpace(x))
                                          .Select(x =>
                                          {
                                              var match = _actionStringMatch.Match(x);
                                              if (!match.Success) return null;
                                              int id;
                                              ExpectedActionType type;
                                              ExpectedActionStatus status;
                                              if (!int.TryParse(match.Groups["id"].Value, out id)) return null;
                                              // Case-insensitive enum parsing matches the
                                              // case-insensitive regex, so "restart" and "Restart"
                                              // both give the same type.
                                              if (!Enum.TryParse(match.Groups["type"].Value, true, out type)) return null;
                                              if (!Enum.TryParse(match.Groups["status"].Value, true, out status)) return null;
                                              return new ExpectedAction(id, type, status);
                                          })
                                          .Where(x => x != null);
        }

        /// <summary>
        /// Turns the template's string value into the property's type. int and bool use Parse and
        /// throw FormatException on bad text. Nullable versions map blank text to null. For
        /// IEnumerable&lt;T&gt;, the text is split on commas and each item is trimmed and
        /// converted, so "a, b" becomes a List&lt;string&gt; of "a" and "b". Any other type is
        /// returned as the raw string.
        /// </summary>
        private static object ParseConfigPropertyValue(HjsonConfig hjson, PropertyInfo property, Type currentType)
        {
            object result = hjson.GetString(property.Name);
            if (currentType == typeof(int))
            {
                result = int.Parse((string)result);
            }
            else if (currentType == typeof(int?))
            {
                if (string.IsNullOrWhiteSpace((string)result))
                {
                    result = null;
                }
                else
                {
                    result = int.Parse((string)result);
                }
            }
            else if (currentType == typeof(bool))
            {
                result = bool.Parse((string)result);
            }
            else if (currentType == typeof(bool?))
            {
                if (string.IsNullOrWhiteSpace((string)result))
                {
                    result = null;
                }
                else
                {
                    result = bool.Parse((string)result);
                }
            }
            else if (currentType.IsGenericType && currentType.GetGenericTypeDefinition() == typeof(IEnumerable<>))
            {
                Type elementType = currentType.GetGenericArguments()[0];
                // Convert.ChangeType throws for items that do not convert; an empty string becomes
                // a single empty item, not an empty list.
                object[] list = ((string)result).Split(',').Select(v => Convert.ChangeType(v.Trim(), elementType)).ToArray();
                result = Activator.CreateInstance(typeof(List<>).MakeGenericType(elementType), list);
            }
            return result;
        }

        /// <summary>
        /// Writes the display form of the given IDs, joined with commas, into
        /// RegistryPendingActions. It overwrites the earlier value, so calling it with no IDs
        /// replaces the stored list. A config file that cannot be written, or a failed write, is
        /// only logged.
        /// </summary>
        private async Task PersistActionsAsync(IEnumerable<int> actionIds)
        {
            if (IxmebexConfigurationFile.IsWritable() == false)
            {
                Logger.Error($"{nameof(PersistActionsAsync)} Config file is not writable, so cannot persist requested actions.");
                return;
            }

            try
            {
                await IxmebexConfigurationFile.Modify(c =>
                                                      c.RegistryPendingActions = _queuedActions.GetDelimitedDisplayList(actionIds.ToArray())
                                                                                                .Join(","))
                                          .ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                var e = ex.GetBaseException();
                Logger.Error(Logger.IsDebugEnabled ? $"{nameof(PersistActionsAsync)} Failed to record actions to the config file. {e}" : $"{nameof(PersistActionsAsync)} Failed to record actions to the config file. {e.Message}");
            }
        }

        /// <summary>
        /// Restores actions saved before a restart. RestartPending becomes Completed because the
        /// restart has happened, and InProgress becomes Error because its run was cut off. Other
        /// statuses load unchanged. Completed and Error entries are then reported and removed by
        /// the loop's first pass.
        /// </summary>
        private async Task LoadPersistedActionsAsync()
        {
            var rawActions = IxmebexConfigurationFile.RegistryPendingActions;
            if (string.IsNullOrWhiteSpace(rawActions)) return;

            foreach (var action in SplitActionList(rawActions))
            {
                Logger.Info($"Setting Action[{action}] to {ExpectedActionStatus.Completed}");
                if (action.Status == ExpectedActionStatus.RestartPending)
                    action.Status = ExpectedActionStatus.Completed;
                if (action.Status == ExpectedActionStatus.InProgress)
                    action.Status = ExpectedActionStatus.Error;
                if (!_queuedActions.TryAdd(action))
                    Logger.Error($"Unable to load Action[{action}] into queue.");
            }
            // Overwrites the stored list straight after loading so the same actions are not
            // replayed after a later restart.
            await PersistActionsAsync(Enumerable.Empty<int>());
        }

        /// <summary>
        /// Sends the edge ID, the action ID and the status name through the DNS protocol's Status
        /// call. Cancellation and every other failure are logged at debug level and swallowed. The
        /// caller carries on as if the report succeeded, and nothing retries it.
        /// </summary>
        private async Task UpdateRegistryStatusAsync(int actionId, ExpectedActionStatus status)
        {
            try
            {
                Logger.Debug(() => $"{nameof(UpdateRegistryStatusAsync)} {nameof(ExpectedAction)}={actionId}, Status={status}");
                await IxmebexDnsProtocol.Status(Logger, IxmebexConfigurationFile.EdgeId, actionId.ToString(), status.ToString())
                                    .ConfigureAwait(false);
            }
            catch (Exception ex) when (ex is TaskCanceledException || ex is OperationCanceledException)
            {
                Logger.Debug(() => nameof(UpdateRegistryStatusAsync) + " Registry update aborted");
            }
            catch (Exception ex)
            {
                Logger.Debug(() => nameof(UpdateRegistryStatusAsync) + " Registry update failed: " + ex.GetMessages());
                Logger.Debug(() => ex.StackTrace);
            }
        }
    }
}

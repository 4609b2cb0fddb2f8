/*
 * Base for engine controllers that start once and keep named background tasks. Start uses an
 * atomic counter to block repeat calls, runs the subclass's StartInternal, logs and rethrows any
 * failure, and sets StartCompleted only after success. Subclasses register work through RunTask,
 * which stores each task by name and attaches a continuation that logs how it ended. A fault or
 * cancellation while the application is not exiting publishes an EngineShutdown on the bus.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using NLog;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine
{
    public abstract class BaseController
    {
        /// <summary>
        /// Keyed by task name; Dictionary.Add throws on a duplicate, so each name can be registered
        /// only once.
        /// </summary>
        private readonly Dictionary<string, Task> _tasks = new Dictionary<string, Task>();
        /// <summary>
        /// An int rather than a bool so Interlocked.Increment lets exactly one caller see the value
        /// 1.
        /// </summary>
        private int _startCalled;

        protected BaseController(ApplicationExitingToken applicationExitingToken, MessageBus bus)
            : this(applicationExitingToken, bus, null)
        {
        }

        protected BaseController(ApplicationExitingToken applicationExitingToken, MessageBus bus, Logger logger)
        {
            ApplicationExiting = applicationExitingToken ?? ApplicationExitingToken.None;
            Bus = bus;
            Logger = logger ?? LogManager.GetLogger(LoggerName);
        }

        protected CancellationToken ApplicationExiting { get; }
        protected MessageBus Bus { get; }
        protected Logger Logger { get; }
        protected bool StartInvoked => _startCalled > 0;
        protected bool StartCompleted { get; private set; }
        public IEnumerable<KeyValuePair<string, Task>> Tasks => _tasks;
        /// <summary>
        /// A task counts as running until it reaches one of the three final statuses; names come
        /// out prefixed, e.g. a task "poll" in a controller whose LoggerName is "Feed" is listed as
        /// "Feed.poll".
        /// </summary>
        public IEnumerable<string> RunningTasks => _tasks
                                                   .Where(x => x.Value.Status != TaskStatus.RanToCompletion &&
                                                               x.Value.Status != TaskStatus.Faulted &&
                                                               x.Value.Status != TaskStatus.Canceled)
                                                   .Select(x => LoggerName + "." + x.Key);

        public abstract string LoggerName { get; }

        public async Task Start()
        {
            // A second call sees 2 and throws; the counter is never reset, so a failed start
            // cannot be retried.
            if (Interlocked.Increment(ref _startCalled) != 1)
                throw new InvalidOperationException("Start() already called");

            try
            {
                await StartInternal()
                    .ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Logger.Error($"Startup error: {ex.GetMessages()}");
                Logger.Debug(ex);
                throw;
            }

            // Not reached when StartInternal throws.
            StartCompleted = true;
        }

        protected abstract Task StartInternal();

        protected void RunTask(string taskName, Task task)
        {
            _tasks.Add(taskName, task);

            Logger.Debug($"Added task {LoggerName}.{taskName}");

            task.ContinueWith(r =>
            {
                // While the application is exiting, faulted or cancelled endings are expected and
                // only logged at debug level.
                if (ApplicationExiting.IsCancellationRequested)
                {
                    Logger.Debug($"Task {taskName} has ended with status {r.Status}");
                }
                else if (r.IsFaulted || r.IsCanceled)
                {
                    var message = r.Exception != null
                        ? $"Task {taskName} has ended unexpectedly with error {r.Exception.GetMessages()}"
                        : $"Task {taskName} has ended unexpectedly with status {r.Status}";

                    Logger.Error(message);

                    Bus.Publish(new EngineShutdown(
                        msg: message,
                        source: $"{taskName} exited {r.Status}",
                        exitCode: ExitCode.UnexpectedTaskException,
                        delay: 10.Seconds()));
                }
                else
                {
                    Logger.Warn($"Task {taskName} has ended with status {r.Status}");
                }
            });
        }

        protected void RunTask(string taskName, Func<Task> taskBody)
        {
            // taskBody runs on the calling thread up to its first await before the task is
            // registered.
            RunTask(taskName, taskBody());
        }

        protected void RunTask(string taskName, Action taskBody)
        {
            // The token only stops the body from starting if it is already cancelled; a running
            // body must check ApplicationExiting itself.
            RunTask(taskName, Task.Run(taskBody, ApplicationExiting));
        }
    }
}

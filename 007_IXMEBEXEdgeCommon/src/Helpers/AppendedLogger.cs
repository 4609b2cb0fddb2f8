/*
 * Wraps an NLog Logger so that each message written through it gets a per-thread suffix appended.
 * The suffix is kept in a static dictionary keyed by process id and managed thread id, so it
 * belongs to the calling thread rather than to one instance, and every AppendedLogger used on that
 * thread picks it up. GetLogger with an appendedMessage stores the suffix, and each Debug, Info,
 * Warn, Error and Trace call looks it up again. Dispose or Cleanup removes it. All three steps
 * must run on the same thread, because the key is rebuilt from the current thread on every call.
 */
using NLog;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Reflection;
using System.Threading;
using System;

namespace IXMEBEX.Edge.Common.Helpers
{
    /// <summary>
    /// This logger wrapper class is to be used for appending extra information to error messages that are being
    /// written to either implement a logging standard or provide critical information about a process.
    /// </summary>
    [Obfuscation(Exclude = true)]
    public class AppendedLogger : IDisposable
    {
        /// <summary>
        /// Shared by all instances. An entry stays until Cleanup runs on its thread, so a reused
        /// thread keeps the last suffix set on it.
        /// </summary>
        private static readonly ConcurrentDictionary<string, string> AppendedMessageDictionary = new ConcurrentDictionary<string, string>();

        private readonly Logger _logger;
        public bool IsDebugEnabled => _logger.IsDebugEnabled;

        public bool IsTraceEnabled => _logger.IsTraceEnabled;

        private AppendedLogger(string loggerNamespace)
        {
            _logger = LogManager.GetLogger(loggerNamespace);
        }

        private AppendedLogger(string loggerNamespace, string appendedMessage)
            : this(loggerNamespace)
        {
            // Stores the suffix for the calling thread, replacing any suffix another logger set
            // there earlier.
            SetAppendedMessage(appendedMessage);
        }

        public static AppendedLogger GetLogger(string loggerNamespace)
        {
            return new AppendedLogger(loggerNamespace);
        }

        public static AppendedLogger GetLogger(string loggerNamespace, string appendedMessage)
        {
            return new AppendedLogger(loggerNamespace, appendedMessage);
        }

        public void Debug(string message)
        {
            _logger.Debug(GetAppendedMessage(message));
        }

        /// <summary>
        /// To support ReleaseFastLogger.Disabled checks.
        /// </summary>
        /// <param name="messageFunction"></param>
        public void Debug(MessageDelegate messageFunction)
        {
            // The delegate runs at once, and its text goes through Debug(string), which appends
            // the suffix.
            Debug(messageFunction());
        }

        public void Error(string message)
        {
            _logger.Error(GetAppendedMessage(message));
        }

        public void Error(string message, Exception exception)
        {
            _logger.Error(exception, GetAppendedMessage(message));
        }

        public void Error(string message, params string[] paramStrings)
        {
            _logger.Error(GetAppendedMessage(message), paramStrings);
        }

        public void Info(string message)
        {
            _logger.Info(GetAppendedMessage(message));
        }

        public void Info(string message, params string[] paramStrings)
        {
            _logger.Info(GetAppendedMessage(message), paramStrings);
        }

        public void Trace(string message)
        {
            _logger.Trace(GetAppendedMessage(message));
        }

        public void Trace(string message, Exception exception)
        {
            _logger.Trace(exception, GetAppendedMessage(message));
        }

        public void Trace(string message, params string[] paramStrings)
        {
            _logger.Trace(GetAppendedMessage(message), paramStrings);
        }

        /// <summary>
        /// To support ReleaseFastLogger.Disabled checks.
        /// </summary>
        /// <param name="messageFunction"></param>
        public void Trace(MessageDelegate messageFunction)
        {
            Trace(messageFunction());
        }

        public void Warn(string message)
        {
            _logger.Warn(GetAppendedMessage(message));
        }

        private string GetAppendId()
        {
            // For process 4120 on managed thread 7 this yields append_4120_7.
            return $"append_{Process.GetCurrentProcess().Id}_{Thread.CurrentThread.ManagedThreadId}";
        }

        private string GetAppendedMessage(string originalMessage)
        {
            if (LogManager.Configuration == null)
            {
                return string.Empty;
            }

            var threadId = GetAppendId();
            var append = AppendedMessageDictionary.ContainsKey(threadId) ? AppendedMessageDictionary[threadId] : string.Empty;

            // The suffix is joined with no separator, so "Scan done" with " [job 5]" gives "Scan
            // done [job 5]". A whitespace-only suffix leaves the message unchanged.
            return (!string.IsNullOrWhiteSpace(append)) ? originalMessage + append : originalMessage;
        }

        private void SetAppendedMessage(string message)
        {
            if (LogManager.Configuration == null)
            {
                return;
            }

            //set with current thread id as key and message as value in dictionary
            var threadId = GetAppendId();

            if (AppendedMessageDictionary.ContainsKey(threadId))
            {
                // TryUpdate only replaces the value if it still equals the one just read. A null
                // message is stored as empty, which GetAppendedMessage treats as no suffix.
                AppendedMessageDictionary.TryUpdate(threadId, message ?? string.Empty, AppendedMessageDictionary[threadId]);
            }
            else
            {
                AppendedMessageDictionary.TryAdd(threadId, message ?? string.Empty);
            }
        }

        public void Dispose()
        {
            Cleanup();
        }

        public void Cleanup()
        {
            // Removes only the calling thread's entry. A missing key is ignored, so repeated calls
            // do nothing further.
            AppendedMessageDictionary.TryRemove(GetAppendId(), out string appendValue);
        }

        public delegate string MessageDelegate();
    }
}

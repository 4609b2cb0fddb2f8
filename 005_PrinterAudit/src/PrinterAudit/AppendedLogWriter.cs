/*
 * Sends log messages to a shared logger fetched by name, after checking them against the
 * process-wide minimum level in LogSettings. Each Log call puts the writer's source and a
 * separator in front of the text. It then passes the message to the logger's Error, Warn, Debug,
 * Trace or Info method according to its level. The application version is read once, at
 * construction.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Threading;
using IXMEBEX.Edge.Common.Helpers;

namespace PrinterAudit
{
	public class AppendedLogWriter : ILogger
	{
		public AppendedLogWriter(string logName, string source)
		{
			this._logger = AppendedLogger.GetLogger(EncodedStrings.DecodeString(33232), logName);
			this._source = source;
			this._appVersion = AppendedLogWriter.GetAppVersion();
		}

		public void Log(LogLevel level, string format, params object[] args)
		{
			LogLevel currentLevel = this.GetLevel();
			// A message passes only when the configured level is not Off and the message level is
			// at or below it in the enum's order. GetLevel is read on every call, so a change to
			// LogSettings.MinimumLevel takes effect at once.
			if (currentLevel == LogLevel.Off || level > currentLevel)
			{
				return;
			}
			string separator = EncodedStrings.DecodeString(4503);
			string text;
			// With no arguments the text is used as it is, so braces in an exception's text are
			// never read as format placeholders.
			if (args == null || args.Length <= 0)
			{
				text = format;
			}
			else
			{
				text = string.Format(format, args);
			}
			string message = this._source + separator + text;
			// Several levels share one logger method, so Informational and Verbose both go to
			// Debug, and any value not listed goes to Info.
			switch (level)
			{
			case LogLevel.Critical:
			case LogLevel.Error:
				this._logger.Error(message);
				break;
			case LogLevel.Warning:
				this._logger.Warn(message);
				break;
			case LogLevel.Informational:
			case LogLevel.Verbose:
				this._logger.Debug(message);
				break;
			case LogLevel.All:
				this._logger.Trace(message);
				break;
			default:
				this._logger.Info(message);
				break;
			}
		}

		public void LogException(Exception exception)
		{
			// Logging at the current level means the exception always passes the filter unless
			// logging is Off.
			this.Log(this.GetLevel(), exception.ToString(), new object[0]);
		}

		private string FormatEntry(LogLevel level, string message)
		{
			string format = EncodedStrings.DecodeString(33062);
			object[] values = new object[EmbeddedData.ReadInt32(10899)];
			values[EmbeddedData.ReadInt32(10903)] = DateTime.Now.ToString(EncodedStrings.DecodeString(33137), CultureInfo.InvariantCulture);
			values[EmbeddedData.ReadInt32(10907)] = this._appVersion;
			values[EmbeddedData.ReadInt32(10911)] = level;
			values[EmbeddedData.ReadInt32(10915)] = Thread.CurrentThread.ManagedThreadId;
			values[EmbeddedData.ReadInt32(10919)] = message;
			return string.Format(format, values);
		}

		private static string GetAppVersion()
		{
			try
			{
				// GetEntryAssembly can return null under some hosts; the resulting exception sends
				// control to the fallback.
				return Assembly.GetEntryAssembly().GetName().Version.ToString();
			}
			catch (Exception)
			{
				return Assembly.GetCallingAssembly().GetName().Version.ToString();
			}
		}

		/// <summary>
		/// The method is virtual, so a subclass can set its own level; the filter in Log uses
		/// whatever it returns.
		/// </summary>
		public virtual LogLevel GetLevel()
		{
			return LogSettings.MinimumLevel;
		}

		private readonly AppendedLogger _logger;

		private readonly string _appVersion;

		private readonly string _source;
	}
}

/*
 * Appends log entries to text files in a directory chosen once, at construction, and filters
 * messages by the process-wide minimum level. Each entry holds a timestamp, the application
 * version, the level, the thread id and the message with its source in front. Log swallows
 * failures in formatting, in locking and in writing.
 */
using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Threading;

namespace PrinterAudit
{
	public class FileLogWriter : ILogger
	{
		public FileLogWriter(string logName, string source)
		{
			this._logName = ((logName != null) ? logName : EncodedStrings.DecodeString(33216));
			this._source = source;
			this._appVersion = FileLogWriter.GetAppVersion();
			// GetLogDirectory is virtual and is called from the constructor, so an override runs
			// before any derived constructor body.
			this._logDirectory = this.GetLogDirectory();
			this.EnsureLogDirectory();
		}

		private void EnsureLogDirectory()
		{
			// Errors in creating the directory are ignored; if it is still missing, later writes
			// fail inside Log and their entries are dropped.
			try
			{
				if (!Directory.Exists(this._logDirectory))
				{
					Directory.CreateDirectory(this._logDirectory);
				}
			}
			catch
			{
			}
		}

		public void Log(LogLevel level, string format, params object[] args)
		{
			LogLevel currentLevel = this.GetLevel();
			if (currentLevel == LogLevel.Off || level > currentLevel)
			{
				return;
			}
			try
			{
				// The lock belongs to this instance, so it only orders writes from threads that
				// share this writer. If the lock is not taken within the timeout, the exception
				// reaches the outer catch and the entry is lost.
				this._lock.AcquireWriterLock(EmbeddedData.ReadInt32(10855));
				try
				{
					string message = this._source + EncodedStrings.DecodeString(4503) + ((args == null || args.Length == 0) ? format : string.Format(format, args));
					string entry = this.FormatEntry(level, message);
					// The path is worked out again for each entry from the current time, so
					// entries move to a new file whenever the formatted time part changes.
					File.AppendAllText(this.GetLogFilePath(), entry);
				}
				catch
				{
				}
				finally
				{
					this._lock.ReleaseWriterLock();
				}
			}
			catch (Exception)
			{
			}
		}

		public void LogException(Exception exception)
		{
			this.Log(this.GetLevel(), exception.ToString(), new object[0]);
		}

		private string FormatEntry(LogLevel level, string message)
		{
			string format = EncodedStrings.DecodeString(33062);
			object[] values = new object[EmbeddedData.ReadInt32(10859)];
			values[EmbeddedData.ReadInt32(10863)] = DateTime.Now.ToString(EncodedStrings.DecodeString(33137), CultureInfo.InvariantCulture);
			values[EmbeddedData.ReadInt32(10867)] = this._appVersion;
			values[EmbeddedData.ReadInt32(10871)] = level;
			values[EmbeddedData.ReadInt32(10875)] = Thread.CurrentThread.ManagedThreadId;
			values[EmbeddedData.ReadInt32(10879)] = message;
			return string.Format(format, values);
		}

		private static string GetAppVersion()
		{
			try
			{
				return Assembly.GetEntryAssembly().GetName().Version.ToString();
			}
			catch (Exception)
			{
				return Assembly.GetCallingAssembly().GetName().Version.ToString();
			}
		}

		private string GetLogFilePath()
		{
			return Path.Combine(this._logDirectory, this._logName + EncodedStrings.DecodeString(10623) + DateTime.Now.ToString(EncodedStrings.DecodeString(33190)) + EncodedStrings.DecodeString(33207));
		}

		protected virtual string GetLogDirectory()
		{
			return LogSettings.LogDirectory;
		}

		public virtual LogLevel GetLevel()
		{
			return LogSettings.MinimumLevel;
		}

		private readonly string _appVersion;

		private readonly string _logName;

		private readonly string _source;

		private readonly string _logDirectory;

		private readonly ReaderWriterLock _lock = new ReaderWriterLock();
	}
}

/*
 * Sets the default log directory and minimum level once, in the static constructor. If any step
 * throws, both fields keep their defaults, null and the enum's zero value. Both are public mutable
 * fields.
 */
using System;
using System.IO;
using System.Reflection;

namespace PrinterAudit
{
	public static class LogSettings
	{
		static LogSettings()
		{
			try
			{
				LogSettings.AssemblyPath = new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath;
				LogSettings.LogDirectory = Path.Combine(new DirectoryInfo(LogSettings.AssemblyPath.Substring(EmbeddedData.ReadInt32(10883), LogSettings.AssemblyPath.LastIndexOf((char)EmbeddedData.ReadInt32(10887)))).Parent.Parent.FullName, EncodedStrings.DecodeString(33223));
				LogSettings.MinimumLevel = (LogLevel)EmbeddedData.ReadInt32(10891);
			}
			catch (Exception)
			{
			}
		}

		private static readonly string AssemblyPath;

		public static string LogDirectory;

		public static LogLevel MinimumLevel;
	}
}

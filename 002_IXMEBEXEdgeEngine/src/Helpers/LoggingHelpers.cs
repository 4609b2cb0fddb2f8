using System.IO;
using System.Linq;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.PlatformSpecific;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using NLog;
using NLog.Config;
using NLog.Targets;

namespace IXMEBEX.Edge.Engine.Helpers
{
    /// <summary>
    /// The NLog set-up: console logging for the command line, the log folder's files once the config is known,
    /// and the serialized forms objects are logged in.
    /// </summary>
    public static class LoggingHelpers
    {
        public enum SerializeMode
        {
            JsonString,
            JsonIdented,
            ShowNulls
        }

        public const string LogFileName = "ixmebex.log";
        private const string LineLayout = "${longdate} ${level:uppercase=true:padding=-5} ${logger}: ${message}${onexception:${newline}${exception:format=tostring}}";

        private static LogLevel ConsoleLevel { get; set; } = LogLevel.Info;
        private static string ExtraLogFile { get; set; }

        public static void InitializeConfiguration()
        {
            ConfigurationItemFactory.Default.LayoutRenderers.RegisterDefinition("memoryusage", typeof(MemoryUsageLayoutRenderer));
            LogManager.Configuration = new LoggingConfiguration();
        }

        public static void EnableConsoleLogging(bool? debug, bool? trace, string logFile)
        {
            ConsoleLevel = trace == true ? LogLevel.Trace : debug == true ? LogLevel.Debug : LogLevel.Info;
            ExtraLogFile = logFile;
            Apply(null, null);
        }

        /// <summary>Log levels and the log folder from <paramref name="config"/>, the console kept as the command line set it.</summary>
        public static void ReconfigureLogging(IIxmebexConfig config)
        {
            var level = config.Trace == true ? LogLevel.Trace : config.Debug == true ? LogLevel.Debug : LogLevel.Info;
            if (level < ConsoleLevel)
                ConsoleLevel = level;
            Apply(config, level);
        }

        private static void Apply(IIxmebexConfig config, LogLevel fileLevel)
        {
            var configuration = new LoggingConfiguration();
            var console = new ConsoleTarget("console") { Layout = LineLayout };
            configuration.AddRule(ConsoleLevel, LogLevel.Fatal, console, "SNMP.Detail", true);
            configuration.AddRule(ConsoleLevel, LogLevel.Fatal, console);

            if (!string.IsNullOrWhiteSpace(ExtraLogFile))
                configuration.AddRule(ConsoleLevel, LogLevel.Fatal, new FileTarget("extra") { FileName = ExtraLogFile, Layout = LineLayout });

            if (!string.IsNullOrWhiteSpace(config?.LogFolder))
            {
                var file = new FileTarget("file")
                {
                    FileName = Path.Combine(config.LogFolder, LogFileName),
                    ArchiveFileName = Path.Combine(config.LogFolder, "ixmebex.{#}.log"),
                    ArchiveNumbering = ArchiveNumberingMode.Rolling,
                    ArchiveAboveSize = 10 * 1024 * 1024,
                    MaxArchiveFiles = config.MaxArchivedLogs ?? 10,
                    Layout = LineLayout
                };
                var snmpLevel = config.SnmpLogLevel ?? LogLevel.Off;
                if (snmpLevel != LogLevel.Off)
                    configuration.AddRule(snmpLevel, LogLevel.Fatal, file, "SNMP.Detail", true);
                configuration.AddRule(fileLevel, LogLevel.Fatal, file);
            }

            LogManager.Configuration = configuration;
        }

        public static LogLevel ParseLogLevel(string value)
            => string.IsNullOrWhiteSpace(value) ? null : LogLevel.FromString(value.Trim());

        public static string ToSerializedString(this object value, SerializeMode mode = SerializeMode.JsonIdented)
        {
            var settings = new JsonSerializerSettings
            {
                ContractResolver = new RedactingContractResolver(),
                NullValueHandling = mode == SerializeMode.ShowNulls ? NullValueHandling.Include : NullValueHandling.Ignore,
                Formatting = mode == SerializeMode.JsonString ? Formatting.None : Formatting.Indented,
                Converters = { new StringEnumConverter() }
            };
            return JsonConvert.SerializeObject(value, settings);
        }

        public static void LogSerialized(ILogger logger, object value)
            => logger.Info(value.ToSerializedString());

        /// <summary>The first of the platform's log folders that exists or can be made, and written to.</summary>
        public static LogPathConfig GetLogPathConfig(IHostPlatform hostPlatform, string configFilePath, ILogger logger)
        {
            var path = hostPlatform.GetPreferredLogFilePaths(configFilePath).FirstOrDefault(p => p.CreateWritable(logger));
            return path == null ? null : new LogPathConfig(path.FullPath);
        }
    }
}

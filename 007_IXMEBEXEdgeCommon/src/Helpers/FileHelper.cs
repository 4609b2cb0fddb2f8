/*
 * Loads JSON or Hjson from files or strings into typed objects. Hjson is first rewritten as plain
 * JSON text so that Json.NET settings and converters apply. Also reads raw file text with a
 * wrapped error message, and finds the most recently written file matching a pattern under a
 * directory tree.
 */
using System;
using System.IO;
using System.Linq;
using Hjson;
using Newtonsoft.Json;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class FileHelper
    {
        public static T DeserializeJsonFile<T>(string filePath, JsonSerializerSettings jsonSettings = null)
        {
            // A blank path and a path that does not exist both raise FileNotFoundException, with
            // the path in the message.
            if (string.IsNullOrWhiteSpace(filePath) || !File.Exists(filePath))
                throw new FileNotFoundException($"Invalid file path \"{filePath}\"");

            using (var file = File.OpenRead(filePath))
            {
                return JsonConvert.DeserializeObject<T>(
                    HjsonValue.Load(file).ToString(Stringify.Plain), jsonSettings);
            }
        }

        public static T DeserializeHjsonString<T>(string json, params JsonConverter[] jsonCustomConverters)
        {
            return JsonConvert.DeserializeObject<T>(HjsonValue.Parse(json).ToString(
                Stringify.Plain), jsonCustomConverters);
        }

        public static string ReadFileString(string filePath)
        {
            try
            {
                return File.ReadAllText(filePath);
            }
            catch (Exception ex)
            {
                // Any read failure is rethrown as a general Exception that keeps the original as
                // its inner exception.
                throw new Exception($"Failed to read file from  \"{filePath}\". {ex.Message}", ex);
            }
        }

        public static string GetLatestFilePath(string rootDirectory, string fileSearchPattern)
        {
            // A missing directory returns null instead of throwing. No matching file also gives
            // null, through FirstOrDefault.
            if (!Directory.Exists(rootDirectory))
                return null;

            // Searches all subdirectories. OrderByDescending is stable, so files with equal write
            // times keep their enumeration order.
            return Directory.EnumerateFiles(rootDirectory, fileSearchPattern, SearchOption.AllDirectories)
                .Select(x => new { LastWriteTime = File.GetLastWriteTime(x), Path = x })
                .OrderByDescending(x => x.LastWriteTime)?.FirstOrDefault()?.Path;
        }
    }
}

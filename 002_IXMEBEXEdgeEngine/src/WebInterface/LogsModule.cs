/*
 * Lists and serves files from the configured log folder. /logs returns each file there, newest
 * write first, with its size in 1024-based units from SizeSuffix. /logs/{file} streams one file as
 * UTF-8 plain text after rejecting names that carry a directory part.
 */
using System;
using System.IO;
using System.Linq;
using IXMEBEX.Edge.Engine.Configuration;
using Nancy;
using Nancy.Responses;

namespace IXMEBEX.Edge.Engine.WebInterface
{
	public class LogsModule : BaseModule
	{
		static readonly string[] SizeSuffixes = { "bytes", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB" };
		static string SizeSuffix(Int64 value, int decimalPlaces = 1)
		{
			if (value < 0) { return "-" + SizeSuffix(-value, 1); }
			if (value == 0) { return "0.0 bytes"; }

			// mag is the whole power of 1024 in value. For 1,500,000, log base 1024 is about 2.04,
			// so mag is 2 and 1,500,000 / 1,048,576 is about 1.43, shown as "1.4 MB".
			int mag = (int)Math.Log(value, 1024);
			decimal adjustedSize = (decimal)value / ((long)1 << (mag * 10));

			// A value that would round to 1000 or more moves up one unit. For 1,023,990 bytes,
			// 999.99 KB rounds to 1000.0, so it becomes 0.98 MB and shows as "1.0 MB".
			if (Math.Round(adjustedSize, decimalPlaces) >= 1000)
			{
				mag += 1;
				adjustedSize /= 1024;
			}

			return string.Format("{0:n" + decimalPlaces + "} {1}", adjustedSize, SizeSuffixes[mag]);
		}

		public LogsModule(IIxmebexConfig config)
		{
			Get["/logs"] = a =>
			{
				var logFiles = new DirectoryInfo(config.LogFolder).EnumerateFiles().Select(x => new
				{
					File = x.Name,
					Size = SizeSuffix(x.Length),
					LastWriteTime = x.LastWriteTime
				}).OrderByDescending(x => x.LastWriteTime);

				return NegotiatedResponse(logFiles, "logs", "PRIVILIX IXMEBEX - Logs");
			};

			Get["/logs/{file}"] = p =>
			{
				string file = p.file.ToString();

				// A name with a path part, such as "sub/a.log", has a directory name and gets a
				// 400 response, so only entries directly in the log folder are served.
				if (!string.IsNullOrWhiteSpace(Path.GetDirectoryName(file)))
					return ErrorResponse(HttpStatusCode.BadRequest, "Invalid directory");

				return new GenericFileResponse(Path.Combine(config.LogFolder, file), "text/plain; charset=utf-8", Context);
			};
		}
	}
}

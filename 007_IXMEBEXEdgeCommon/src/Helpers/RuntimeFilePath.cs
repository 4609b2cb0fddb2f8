/*
 * Builds a file path from a base directory, an optional subpath and a file name on top of
 * RuntimePath, and opens the file after some checks. TryOpenFile turns down a missing file when
 * AllowCreate is false. It then has CheckSubdirectory check the directory, which may create it and
 * must be writable for every mode except Open, and only then calls File.Open. Each failure returns
 * false with a null stream, traced when a logger is given.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NLog;

namespace IXMEBEX.Edge.Common.Helpers
{
	/// <summary>
	/// RuntimeFilePath composes runtime reference to a file (path and name) on the fly
	/// using Windows wellknown directories included in System.Environment.SpecialFolder enum
	/// </summary>
	public class RuntimeFilePath : RuntimePath
	{
		/// <summary>
		/// When false, TryOpenFile fails for a file that does not exist yet, whatever the mode.
		/// </summary>
		public bool AllowCreate { get; set; } = true;

		public RuntimeFilePath(IEnumerable<string> systemDirectory, IEnumerable<string> subpath, string filename)
			: base(systemDirectory, subpath)
		{
			this.Filename = filename;
		}

		public RuntimeFilePath(string systemDirectory, IEnumerable<string> subpath, string filename)
			: this(new[] { systemDirectory }, subpath, filename)
		{
		}

		public RuntimeFilePath(IEnumerable<string> systemDirectory, string filename)
			: this(systemDirectory, Enumerable.Empty<string>(), filename)
		{
		}

		public RuntimeFilePath(string systemDirectory, string filename)
			: this(new[] { systemDirectory }, Enumerable.Empty<string>(), filename)
		{
		}

		public string Filename { get; }

		/// <summary>
		/// A null SystemDirectory or Subpath counts as empty, so with both null the result is just
		/// Filename.
		/// </summary>
		public override string FullPath => Path.Combine(this.SystemDirectory ?? string.Empty, this.Subpath ?? string.Empty, Filename);

		/// <summary>
		/// Returns this so the call can be chained after a constructor.
		/// </summary>
		public RuntimeFilePath SetAllowCreate(bool value)
		{
			AllowCreate = value;
			return this;
		}

		public bool TryOpenFile(ILogger logger, FileMode fileMode, FileAccess fileAccess, FileShare fileShare, out FileStream stream)
		{
			// Checked first, so a missing file is turned down before any directory is created or
			// tested.
			if (!AllowCreate && !File.Exists(FullPath))
			{
				logger?.Trace(() => $"TryOpenFile: Cannot find {FullPath} and AllowCreate=false");
				stream = null;
				return false;
			}

			// Open needs an existing file, so only the other modes, including OpenOrCreate and
			// Append, may create the directory and require it writable.
			if (!CheckSubdirectory(logger, allowCreate: fileMode != FileMode.Open, checkWritable: fileMode != FileMode.Open))
			{
				stream = null;
				return false;
			}

			try
			{
				logger?.Trace(() => $"TryOpenFile: Trying to {fileMode} {FullPath} (access={fileAccess}, share={fileShare})");
				stream = File.Open(FullPath, fileMode, fileAccess, fileShare);

				return true;
			}
			catch (System.Exception ex)
			{
				logger?.Trace(() => $"TryOpenFile: Failed to {fileMode} {FullPath}: {ex.Message} (access={fileAccess}, share={fileShare})");
				stream = null;

				return false;
			}
		}

		/// <summary>
		/// With no logger, none of the checks are traced.
		/// </summary>
		public bool TryOpenFile(FileMode fileMode, FileAccess fileAccess, FileShare fileShare, out FileStream stream)
			=> TryOpenFile(null, fileMode, fileAccess, fileShare, out stream);
	}
}

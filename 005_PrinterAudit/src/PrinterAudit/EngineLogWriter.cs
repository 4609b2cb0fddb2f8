/*
 * A file log writer with a fixed log name; callers supply only the source.
 */
namespace PrinterAudit
{
	public class EngineLogWriter : FileLogWriter
	{
		public EngineLogWriter(string source) : base(EncodedStrings.DecodeString(33257), source)
		{
		}

		private const string LogName = "engine";
	}
}

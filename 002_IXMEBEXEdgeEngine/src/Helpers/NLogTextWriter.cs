/*
 * Adapts a TextWriter to an NLog logger. Single characters gather in a buffer until a newline
 * arrives, and then the collected text is logged at the configured level with a "SigR: " prefix.
 * Carriage returns are dropped, so CRLF and LF endings give the same line. Whole-line writes skip
 * the buffer and go straight to the logger.
 */
using System.IO;
using System.Text;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class NLogTextWriter : TextWriter
    {
        private readonly StringBuilder _buffer = new StringBuilder();
        private readonly object _bufferLock = new object();

        public NLogTextWriter(Logger logger, LogLevel logLevel)
        {
            this.Logger = logger;
            this.LogLevel = logLevel;
            this.Logger.Trace($"NLogTextWriter initalized with {logLevel}");
        }

        public Logger Logger { get; set; }

        public LogLevel LogLevel { get; set; }

        public override Encoding Encoding
        {
            get
            {
                return Encoding.UTF8;
            }
        }

        public override void WriteLine(char[] buffer, int index, int count)
        {
            this.WriteLine(new string(buffer, index, count));
        }

        public override void WriteLine(string value)
        {
            this.Logger.Log(this.LogLevel, "SigR: " + value);
        }

        public override void Write(char value)
        {
            switch (value) {
            case '\r':
                return;

            case '\n':
                // Logging and clearing under one lock stops another thread's characters from
                // slipping in between, so each buffered line is logged exactly once.
                lock (_bufferLock) {
                    WriteLine(_buffer.ToString());
                    _buffer.Clear();
                }
                return;
            default:
                lock (_bufferLock) {
                    _buffer.Append(value);
                }
                return;
            }
        }
    }
}

/*
 * Replaces a stream's whole content with text, encoded as UTF-8 and with line endings converted to
 * the platform newline.
 */
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Common
{
    public static class FileStreamExtensions
    {
        public static async Task WriteAllTextAsync(this Stream stream, string data)
        {
            var bytes = Encoding.UTF8.GetBytes(NormalizeLineEndings(data));
            stream.Seek(0, SeekOrigin.Begin);
            await stream.WriteAsync(bytes, 0, bytes.Length).ConfigureAwait(false);
            // SetLength cuts off any old content past the new bytes; without it, shorter text
            // would leave a stale tail. The stream must be seekable and writable.
            stream.SetLength(bytes.Length);
            // For a FileStream, Flush(true) also flushes the operating system's buffers to disk.
            if (stream is FileStream fileStream)
                fileStream.Flush(true);
        }

        public static async Task WriteAllTextAsync(this Stream file, Stream content)
        {
            if (content.CanSeek)
                content.Seek(0, SeekOrigin.Begin);

            // The content is read from its start (when seekable) to its end through StreamReader,
            // then written as text.
            await WriteAllTextAsync(file, new StreamReader(content).ReadToEnd()).ConfigureAwait(false);
        }

        private static string NormalizeLineEndings(string input)
        {
            // CRLF is collapsed first so that on Windows "a\r\nb\nc" becomes "a\r\nb\r\nc".
            // Otherwise the existing CRLF would turn into "\r\r\n".
            return input.Replace("\r\n", "\n").Replace("\n", Environment.NewLine);
        }
    }
}

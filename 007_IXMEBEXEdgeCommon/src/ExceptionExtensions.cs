/*
 * Flattens an exception and its chain of inner exceptions into one string. Messages are joined by
 * ": " and the walk stops at maxDepth printed levels.
 */
using System;
using System.Linq;
using System.Text;

namespace IXMEBEX.Edge.Common
{
    public static class ExceptionExtensions
    {
        public static string GetMessages(this Exception exception, byte maxDepth = 10)
        {
            if (exception == null)
                return null;

            // Any exception thrown while building the text is swallowed and replaced by a fixed
            // string.
            try
            {
                var result = new StringBuilder();
                SafeAppendMessage(result, exception, maxDepth);
                return result.ToString();
            }
            catch
            {
                return "Indeterminable Exception";
            }
        }

        private static void SafeAppendMessage(StringBuilder result, Exception exception, byte maxDepth, byte depth = 0)
        {
            if (exception == null)
                return;

            // Only printed exceptions advance depth. With maxDepth 1, exception "A" with inner "B"
            // gives "A: (truncated)", and maxDepth 0 gives just ": (truncated)".
            if (depth >= maxDepth)
            {
                result.Append(": (truncated)");
                return;
            }

            // An AggregateException's own message is skipped and depth does not advance. The
            // recursion follows its InnerException, which is its first inner exception.
            if (!(exception is AggregateException))
            {
                if (depth > 0)
                    result.Append(": ");
                depth++;
                try
                {
                    result.Append(exception.Message);
                }
                catch (Exception)
                {
                    // If the Message getter throws, the runtime type name is written instead.
                    result.Append("Exception ").Append(exception.GetType());
                }
            }
            if (exception.InnerException != null)
                SafeAppendMessage(result, exception.InnerException, maxDepth, depth);
        }
    }
}

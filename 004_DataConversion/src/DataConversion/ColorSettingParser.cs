/*
 * Checks a header and a descriptor against a shared regex and checks that the value buffer has a
 * fixed length. It then builds a second regex from the header and pulls two groups out of the
 * descriptor, which are parsed as a Category and a DataSource. The two names form a key, and the
 * four bytes are read as a big-endian float. Every early exit returns a flag read from embedded
 * data. Parse failures are logged with the descriptor and its stack trace.
 */
using IXMEBEX.Edge.Common.Helpers;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;

namespace DataConversion
{
    internal class ColorSettingParser
    {
        /// <summary>
        /// The logger name comes from the string table, not a literal.
        /// </summary>
        private static readonly AppendedLogger Logger = AppendedLogger.GetLogger(StringTable.Get(17367));

        public ColorSettingParser()
        {
        }

        internal static bool TryParseColorSetting(string header, string descriptor, byte[] valueBytes, out KeyValuePair<string, float> result)
        {
            // The inputs are kept on a context object so that the trace builders below can read
            // them when the logger calls them.
            ParseContext context = new ParseContext();
            context.Header = header;
            context.Descriptor = descriptor;
            context.ValueBytes = valueBytes;
            result = default(KeyValuePair<string, float>);
            if (context.Header.IsNullOrWhiteSpace() || !Regex.Match(context.Header, StringTable.Get(17145)).Success)
            {
                // The method group is passed as a delegate rather than as a finished string.
                Logger.Trace(context.BuildHeaderMessage);
                return EmbeddedDataReader.ReadInt32(2396) != 0;
            }

            if (context.Descriptor.IsNullOrWhiteSpace() || !Regex.Match(context.Descriptor, StringTable.Get(17145)).Success)
            {
                // The descriptor message uses a separate holder that carries only the descriptor
                // text.
                ErrorContext errorContext = new ErrorContext();
                errorContext.DescriptorText = context.Descriptor;
                Logger.Trace(errorContext.BuildDescriptorMessage);
                return EmbeddedDataReader.ReadInt32(2400) != 0;
            }

            // A null buffer and a wrong-length buffer take the same exit, so they are not told
            // apart from one another.
            if (context.ValueBytes == null || context.ValueBytes.Length != EmbeddedDataReader.ReadInt32(2404))
            {
                Logger.Trace(context.BuildLengthMessage);
                return EmbeddedDataReader.ReadInt32(2408) != 0;
            }

            // The header text is inserted between a fixed prefix and a fixed suffix, with one
            // substring replaced first.
            string pattern = StringTable.Get(17176) + context.Header.Replace(StringTable.Get(17179), StringTable.Get(17182)) + StringTable.Get(17187);

            MatchCollection matches = Regex.Matches(context.Descriptor, pattern);
            // Both the number of matches and the group count of the chosen match must equal the
            // stored values, or the stored failure flag is returned.
            if (matches.Count != EmbeddedDataReader.ReadInt32(2412) || matches[EmbeddedDataReader.ReadInt32(2416)].Groups.Count != EmbeddedDataReader.ReadInt32(2420))
            {
                return EmbeddedDataReader.ReadInt32(2424) != 0;
            }

            try
            {
                // Enum.Parse matches member names case-sensitively. An unknown name throws, and
                // the catch below handles it.
                Category category = (Category)Enum.Parse(typeof(Category), matches[EmbeddedDataReader.ReadInt32(2428)].Groups[EmbeddedDataReader.ReadInt32(2432)].Value);
                DataSource dataSource = (DataSource)Enum.Parse(typeof(DataSource), matches[EmbeddedDataReader.ReadInt32(2436)].Groups[EmbeddedDataReader.ReadInt32(2440)].Value);
                // DataSource comes first in the key. For example, Print with Color gives
                // "PRINTCOLOR".
                string key = dataSource.ToString().ToUpper() + category.ToString().ToUpper();

                if (BitConverter.IsLittleEndian)
                {
                    // The bytes are reversed in place, so the bytes are read as big-endian.
                    // Because the context holds the caller's array reference, the caller's buffer
                    // is reversed too.
                    Array.Reverse(context.ValueBytes);
                }

                float value = BitConverter.ToSingle(context.ValueBytes, EmbeddedDataReader.ReadInt32(2444));

                result = new KeyValuePair<string, float>(key, value);
                return EmbeddedDataReader.ReadInt32(2448) != 0;
            }
            catch (Exception ex)
            {
                // The argument slots for the descriptor and the stack trace come from stored
                // indices.
                string[] errorArgs = new string[EmbeddedDataReader.ReadInt32(2452)];
                errorArgs[EmbeddedDataReader.ReadInt32(2456)] = context.Descriptor;
                errorArgs[EmbeddedDataReader.ReadInt32(2460)] = ex.StackTrace;
                Logger.Error(StringTable.Get(17252), errorArgs);
            }

            // This is reached only after an exception has been logged, so result stays at its
            // default.
            return EmbeddedDataReader.ReadInt32(2464) != 0;
        }

        private sealed class ParseContext
        {
            public string Header;

            public string Descriptor;

            public byte[] ValueBytes;

            public ParseContext()
            {
            }

            internal string BuildHeaderMessage()
            {
                return StringTable.Get(20432) + Header + StringTable.Get(20477);
            }

            internal string BuildLengthMessage()
            {
                // Both the descriptor and the byte array are passed to the format string.
                return string.Format(StringTable.Get(20480), Descriptor, ValueBytes);
            }
        }

        private sealed class ErrorContext
        {
            public string DescriptorText;

            public ErrorContext()
            {
            }

            internal string BuildDescriptorMessage()
            {
                return StringTable.Get(20589) + DescriptorText + StringTable.Get(20477);
            }
        }

        internal enum Category
        {
            Mono = 1,

            Color = 2,

            CompositeBlack = 3,

            GeneralOfficeAccent = 4,

            /// <summary>
            /// GeneralOfficeColor takes the value 5 and each later member adds one, so MaxDpiColor
            /// is 11.
            /// </summary>
            GeneralOfficeColor,

            ProfessionalAccent,

            ProfesionalColor,

            PresentationAccent,

            PresentationColor,

            MaxDpiAccent,

            MaxDpiColor
        }

        internal enum DataSource
        {
            Print = 1,
            /// <summary>
            /// Copy is 2 and Fax is 3.
            /// </summary>
            Copy,
            Fax
        }
    }
}

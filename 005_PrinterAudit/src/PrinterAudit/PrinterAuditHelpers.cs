/*
 * Static helpers for a printer-audit program. They cover lookup tables built from decoded strings
 * and embedded values, reading runtime data files from an etc folder, and binary deserialization
 * restricted by a type binder. They also provide a salted SHA-512 hash, decoding of hex and
 * code-point strings, and CSV rendering of DataTables and audit records, with most methods
 * standing alone. The only shared state is the static dictionaries, built once when the type
 * initializes and kept as mutable objects. LoadEmbeddedResource and DeserializeBytes both funnel
 * into DeserializeStream, and every failure on that path ends as a ResourceLoadException.
 * NormalizeStringValue depends on DecodeCodePoints, and GetAuditFieldType depends on
 * PrinterAuditData.AllKeys and FieldTypes lining up index by index.
 */
using DataConversion;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using IXMEBEX.Fallback.Onsite.Common;
using System.Data;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using System.Xml.Serialization;
using System.IO;
using System.Xml;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text.RegularExpressions;
using System.Net;
using System.Runtime.Serialization;
using Zenvivia.Printing.PrinterProcessors.StuffedCartridges;
using IXMEBEX.Edge.Common;
using System.Security.Cryptography;
using IXMEBEX.Fallback.Onsite.Common.Helpers;
using IXMEBEX.Edge.Engine;
using System.Diagnostics;


namespace PrinterAudit
{
	/// <summary>
	/// Holds only static members, so it is never instantiated for state; sealed so no subclass can
	/// add any.
	/// </summary>
	public sealed class PrinterAuditHelpers
	{
		/// <summary>
		/// Maps a decoded key to one or more decoded names. The collection initializer calls Add,
		/// so two keys decoding to the same text would throw during type initialization and make
		/// the whole class unusable. The decoded value at 8156 appears in two different groups, and
		/// the key at 24156 is also listed in IgnoredKeys.
		/// </summary>
		internal static Dictionary<string, string[]> FieldGroups = new Dictionary<string, string[]>
		{
			{ EncodedStrings.DecodeString(24156), new[] { EncodedStrings.DecodeString(27713) } },
			{ EncodedStrings.DecodeString(24159), new[] { EncodedStrings.DecodeString(27730), EncodedStrings.DecodeString(27751) } },
			{ EncodedStrings.DecodeString(27772), new[] { EncodedStrings.DecodeString(27775), EncodedStrings.DecodeString(27796), EncodedStrings.DecodeString(27817), EncodedStrings.DecodeString(27852) } },
			{ EncodedStrings.DecodeString(27875), new[] { EncodedStrings.DecodeString(27878), EncodedStrings.DecodeString(27899) } },
			{ EncodedStrings.DecodeString(27920), new[] { EncodedStrings.DecodeString(27923), EncodedStrings.DecodeString(27944), EncodedStrings.DecodeString(27965) } },
			{ EncodedStrings.DecodeString(28002), new[] { EncodedStrings.DecodeString(28005), EncodedStrings.DecodeString(28026), EncodedStrings.DecodeString(28047) } },
			{ EncodedStrings.DecodeString(28080), new[] { EncodedStrings.DecodeString(28085), EncodedStrings.DecodeString(28106) } },
			{ EncodedStrings.DecodeString(28127), new[] { EncodedStrings.DecodeString(28132), EncodedStrings.DecodeString(28153) } },
			{ EncodedStrings.DecodeString(28174), new[] { EncodedStrings.DecodeString(28179), EncodedStrings.DecodeString(28200), EncodedStrings.DecodeString(28221), EncodedStrings.DecodeString(28242) } },
			{ EncodedStrings.DecodeString(28265), new[] { EncodedStrings.DecodeString(28270), EncodedStrings.DecodeString(28293) } },
			{ EncodedStrings.DecodeString(28332), new[] { EncodedStrings.DecodeString(28337), EncodedStrings.DecodeString(28356) } },
			{ EncodedStrings.DecodeString(28375), new[] { EncodedStrings.DecodeString(28380) } },
			{ EncodedStrings.DecodeString(28393), new[] { EncodedStrings.DecodeString(28398) } },
			{ EncodedStrings.DecodeString(28411), new[] { EncodedStrings.DecodeString(8156) } },
			{ EncodedStrings.DecodeString(28418), new[] { EncodedStrings.DecodeString(28425), EncodedStrings.DecodeString(28448), EncodedStrings.DecodeString(28467) } },
			{ EncodedStrings.DecodeString(28490), new[] { EncodedStrings.DecodeString(28497), EncodedStrings.DecodeString(28520) } },
			{ EncodedStrings.DecodeString(28543), new[] { EncodedStrings.DecodeString(28550) } },
			{ EncodedStrings.DecodeString(28557), new[] { EncodedStrings.DecodeString(28564) } },
			{ EncodedStrings.DecodeString(28579), new[] { EncodedStrings.DecodeString(8156), EncodedStrings.DecodeString(28588) } },
			{ EncodedStrings.DecodeString(28607), new[] { EncodedStrings.DecodeString(28616) } },
			{ EncodedStrings.DecodeString(28629), new[] { EncodedStrings.DecodeString(28638) } },
			{ EncodedStrings.DecodeString(28663), new[] { EncodedStrings.DecodeString(28672) } },
			{ EncodedStrings.DecodeString(28685), new[] { EncodedStrings.DecodeString(28694) } },
			{ EncodedStrings.DecodeString(28703), new[] { EncodedStrings.DecodeString(28712) } },
			{ EncodedStrings.DecodeString(28725), new[] { EncodedStrings.DecodeString(28734) } },
			{ EncodedStrings.DecodeString(28747), new[] { EncodedStrings.DecodeString(28756) } },
			{ EncodedStrings.DecodeString(28781), new[] { EncodedStrings.DecodeString(28790) } },
			{ EncodedStrings.DecodeString(28815), new[] { EncodedStrings.DecodeString(28824) } },
			{ EncodedStrings.DecodeString(28839), new[] { EncodedStrings.DecodeString(28850) } },
			{ EncodedStrings.DecodeString(28865), new[] { EncodedStrings.DecodeString(28876) } },
			{ EncodedStrings.DecodeString(28891), new[] { EncodedStrings.DecodeString(28902) } },
			{ EncodedStrings.DecodeString(28917), new[] { EncodedStrings.DecodeString(28928) } },
			{ EncodedStrings.DecodeString(28943), new[] { EncodedStrings.DecodeString(28954) } },
			{ EncodedStrings.DecodeString(28971), new[] { EncodedStrings.DecodeString(28982) } },
		};

		/// <summary>
		/// Decoded once when the type initializes; every later read returns the same string
		/// instance.
		/// </summary>
		public static readonly string ScanSettingsName = EncodedStrings.DecodeString(27122);

		/// <summary>
		/// GetRuntimeData walks these keys, so only the files named here are ever read. The
		/// dictionary is public and mutable, so entries added or removed at runtime change what
		/// later loads pick up.
		/// </summary>
		public static Dictionary<RuntimeDataFile, string> RuntimeDataFiles = new Dictionary<RuntimeDataFile, string>
		{
			[RuntimeDataFile.FileOne] = EncodedStrings.DecodeString(28999),
			[RuntimeDataFile.FileTwo] = EncodedStrings.DecodeString(29024),
			[RuntimeDataFile.FileThree] = EncodedStrings.DecodeString(29057),
			[RuntimeDataFile.FileFour] = EncodedStrings.DecodeString(29090),
			[RuntimeDataFile.FileFive] = EncodedStrings.DecodeString(29121),
			[RuntimeDataFile.FileSix] = EncodedStrings.DecodeString(29152),
			[RuntimeDataFile.FileSeven] = EncodedStrings.DecodeString(29183),
		};

		/// <summary>
		/// Keys are AuditField values cast from 32-bit integers read from embedded data at fixed
		/// offsets. If two offsets yield the same integer, Add throws at type initialization.
		/// GetAuditFieldValues hands out this same instance.
		/// </summary>
		private static Dictionary<AuditField, string> _auditFieldsMapping = new Dictionary<AuditField, string>
		{
			[(AuditField)EmbeddedData.ReadInt32(9399)] = EncodedStrings.DecodeString(29216),
			[(AuditField)EmbeddedData.ReadInt32(9403)] = EncodedStrings.DecodeString(29522),
			[(AuditField)EmbeddedData.ReadInt32(9407)] = EncodedStrings.DecodeString(12167),
			[(AuditField)EmbeddedData.ReadInt32(9411)] = EncodedStrings.DecodeString(29581),
			[(AuditField)EmbeddedData.ReadInt32(9415)] = EncodedStrings.DecodeString(29887),
		};

		/// <summary>
		/// Used as a set: every value is null and only key membership matters. It includes the
		/// literal "SN:", the same text NormalizeStringValue turns into null. A duplicate decoded
		/// key would throw during type initialization.
		/// </summary>
		public static readonly Dictionary<string, string> IgnoredKeys = new Dictionary<string, string>
		{
			{ EncodedStrings.DecodeString(4570), null },
			{ EncodedStrings.DecodeString(4540), null },
			{ EncodedStrings.DecodeString(6), null },
			{ "SN:", null },
			{ EncodedStrings.DecodeString(27173), null },
			{ EncodedStrings.DecodeString(2913), null },
			{ EncodedStrings.DecodeString(27188), null },
			{ EncodedStrings.DecodeString(27197), null },
			{ EncodedStrings.DecodeString(27230), null },
			{ EncodedStrings.DecodeString(27245), null },
			{ EncodedStrings.DecodeString(27262), null },
			{ EncodedStrings.DecodeString(27281), null },
			{ EncodedStrings.DecodeString(27302), null },
			{ EncodedStrings.DecodeString(27325), null },
			{ EncodedStrings.DecodeString(27350), null },
			{ EncodedStrings.DecodeString(27361), null },
			{ EncodedStrings.DecodeString(27364), null },
			{ EncodedStrings.DecodeString(27385), null },
			{ EncodedStrings.DecodeString(24156), null },
			{ EncodedStrings.DecodeString(27388), null },
			{ EncodedStrings.DecodeString(27409), null },
			{ EncodedStrings.DecodeString(27424), null },
			{ EncodedStrings.DecodeString(27455), null },
			{ EncodedStrings.DecodeString(27508), null },
			{ EncodedStrings.DecodeString(27519), null },
			{ EncodedStrings.DecodeString(27532), null },
			{ EncodedStrings.DecodeString(27555), null },
			{ EncodedStrings.DecodeString(27580), null },
			{ EncodedStrings.DecodeString(27597), null },
			{ EncodedStrings.DecodeString(27606), null },
			{ EncodedStrings.DecodeString(27625), null },
			{ EncodedStrings.DecodeString(27652), null },
			{ EncodedStrings.DecodeString(27675), null },
			{ EncodedStrings.DecodeString(27698), null },
		};

		/// <summary>
		/// Rounds a value to a precision read from embedded data, then turns two cases into null:
		/// an exact match with one embedded sentinel, and anything above an embedded upper bound.
		/// Every other value comes back as a boxed double, and a null input comes back as null
		/// untouched.
		/// </summary>
		internal static object SanitizeNumeric(object value)
		{
			if (value != null)
			{
				// The (double) cast unboxes, so RoundValue must return a boxed double; any other
				// boxed type throws InvalidCastException here.
				double number = (double)AuditExport.ValueConverter.RoundValue(value, EmbeddedData.ReadInt32(8503));
				// Exact equality is reliable only because the value was rounded first; comparing
				// before rounding could miss near-equal inputs.
				if (number == EmbeddedData.ReadDouble(8507))
				{
					return null;
				}
				if (number > EmbeddedData.ReadDouble(8515))
				{
					return null;
				}
				return number;
			}
			return value;
		}

		#region Runtime data
		/// <summary>
		/// Numbered 0 to 6; these values key both RuntimeDataFiles and the dictionary
		/// GetRuntimeData returns.
		/// </summary>
		public enum RuntimeDataFile
		{
			FileOne = 0,
			FileTwo = 1,
			FileThree = 2,
			FileFour = 3,
			FileFive = 4,
			FileSix = 5,
			FileSeven = 6,
		}

		/// <summary>
		/// For each configured file, it reads baseDirectoryPath + "\etc\" + name when the file
		/// exists and silently skips it when missing. For example, "C:\app" and name N give
		/// "C:\app\etc\N". The result holds only the files found, and it is null rather than empty
		/// when none exist, so callers must check for null.
		/// </summary>
		public static Dictionary<RuntimeDataFile, byte[]> GetRuntimeData(string baseDirectoryPath)
		{
			Dictionary<RuntimeDataFile, byte[]> retDataDictionary = new Dictionary<RuntimeDataFile, byte[]>();
			foreach (RuntimeDataFile dataFileKey in RuntimeDataFiles.Keys)
			{
				byte[] buffer = null;
				// Path.Combine returns its second argument alone if that name is rooted, so an
				// absolute name in RuntimeDataFiles would bypass the base directory.
				string filePath = Path.Combine(baseDirectoryPath + "\\etc\\", RuntimeDataFiles[dataFileKey]);
				if (File.Exists(filePath))
				{
					buffer = File.ReadAllBytes(filePath);
					if (buffer != null)
					{
						retDataDictionary[dataFileKey] = buffer;
					}
				}

			}
			// An empty result becomes null, so callers can tell "nothing found" apart without
			// checking Count.
			if (retDataDictionary.Count == 0)
			{
				retDataDictionary = null;
				return null;
			}
			else
			{
				return retDataDictionary;
			}
		}
		#endregion

		#region APM &MPM Misc
		/// <summary>
		/// Returns the private dictionary itself, not a copy, so any caller that modifies it
		/// changes what every later caller sees.
		/// </summary>
		public static Dictionary<AuditField, string> GetAuditFieldValues()
		{
			return _auditFieldsMapping;
		}
        #endregion

        #region Serialize
        /// <summary>
        /// Loads a manifest resource from the executing assembly by its exact resource name and
        /// deserializes it as T. A null name, or a name with no matching resource, throws
        /// ArgumentNullException; the missing-resource text is passed to the one-string
        /// constructor, which takes it as the parameter name. Deserialization errors are rethrown
        /// as ResourceLoadException carrying the name, stream length and a small byte dump. The
        /// inner exception is already the ResourceLoadException that DeserializeStream throws.
        /// </summary>
        internal static T LoadEmbeddedResource<T>(string resourceName)
        {
            if (resourceName == null)
            {
                throw new ArgumentNullException();
            }
            using (var ms = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
            {
                if (ms == null)
                {
                    throw new ArgumentNullException(resourceName + ": is not found in assembly.");
                }
                try
                {
                    return DeserializeStream<T>(ms);
                }
                catch (Exception ex)
                {
                    // Four placeholders, filled in order by resource name, stream length, dumped
                    // bytes and the collected error messages.
                    var errMsg = "Deserialize object error. \n" +
                                 "ResourceName: {0}, \n" +
                                 "StreamLength: {1}, \n" +
                                 "StreamBytes: {2}, \n" +
                                 "ErrMsg: {3}";
                    // Runs inside the using block, so the stream is still open for Length and
                    // DumpStreamBytes; the dump moves the stream position, which is harmless
                    // because the stream is discarded afterwards.
                    throw new ResourceLoadException(string.Format(errMsg, resourceName,
                        ms.Length, DumpStreamBytes(ms, 32), ex.GetMessages()), ex);
                }
            }
        }

        /// <summary>
        /// Produces a short hex sample for error text. With size 32, as LoadEmbeddedResource passes
        /// it, each loop runs once, since i goes 0 then 32. It therefore emits the byte at offset 0
        /// and the byte at offset 32*32 = 1024. ReadByte returns -1 past the end, which "x2"
        /// formats as "ffffffff". Any exception, such as a non-seekable stream, becomes fallback
        /// text, so the caller's original error is still the one reported.
        /// </summary>
        private static string DumpStreamBytes(Stream ms, int size)
        {
            try
            {
                var buff = new StringBuilder();
                // Seek throws NotSupportedException on non-seekable streams; the catch below turns
                // that into the fallback message.
                var seekPos = ms.Seek(0, SeekOrigin.Begin);
                for (int i = 0; i < size; i += 32)
                {
                    buff.Append("0x");
                    int x = ms.ReadByte();
                    buff.Append(x.ToString("x2")).Append(" ");
                }
                buff.Append("  .. ");
                // Seeking past the end is allowed on seekable streams; the following read then
                // returns -1 instead of throwing.
                seekPos = ms.Seek(32 * size, SeekOrigin.Begin);
                for (int i = 0; i < size; i += 32)
                {
                    buff.Append("0x");
                    int x = ms.ReadByte();
                    buff.Append(x.ToString("x2")).Append(" ");
                }

                return buff.ToString();
            }
            catch (Exception ex)
            {
                return "** Exception Error Cannot Dump " + ex.Message + " **";
            }
        }

        /// <summary>
        /// Wraps the buffer in a MemoryStream and deserializes it as T. A null buffer makes the
        /// MemoryStream constructor throw before the try, so that ArgumentNullException is not
        /// wrapped. Other failures arrive already wrapped by DeserializeStream, and the new message
        /// appends the innermost exception's message.
        /// </summary>
        internal static T DeserializeBytes<T>(byte[] buffer)
        {
            var ms = new MemoryStream(buffer);

            try
            {
                return DeserializeStream<T>(ms);
            }
            catch (Exception ex)
            {
                throw new ResourceLoadException("Error occured at deserialization stage" + ex.GetBaseException().Message, ex);
            }
            finally
            {
                ms?.Dispose();
            }
        }

        /// <summary>
        /// Deserializes one object graph with BinaryFormatter, limited by TypeWhitelistBinder and
        /// with Regex values rebuilt through RegexSurrogateSelector. The caller keeps ownership of
        /// the stream; it is not disposed here. Any failure, including a wrong-type cast to T,
        /// becomes a ResourceLoadException.
        /// </summary>
        internal static T DeserializeStream<T>(Stream ms)
        {
            object retObj = null;
            try
            {
                // Every type name the formatter resolves goes through the binder. Names outside
                // its list throw SerializationException, which the catch below wraps.
                var bf = new BinaryFormatter {Binder = new TypeWhitelistBinder(), SurrogateSelector = new RegexSurrogateSelector()};
                retObj = bf.Deserialize(ms);
                return (T)retObj;
            }
            catch (Exception ex)
            {
                throw new ResourceLoadException("Error occured at deserialization stage.", ex);
            }
        }

        /// <summary>
        /// Resolves types by typeName alone, ignoring assemblyName. Regex maps to the loaded Regex
        /// type. Three nested Hashtable helper types are looked up in the Hashtable's own assembly
        /// with throwOnError set. Any other name passed to the binder throws "Unknown Type.",
        /// failing the whole deserialization.
        /// </summary>
        private class TypeWhitelistBinder : SerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                if (typeName == "System.Text.RegularExpressions.Regex")
                {
                    return typeof(Regex);
                }
                if ((typeName == "System.Collections.Hashtable+SyncHashtable")
                    || (typeName == "System.Collections.Hashtable+HashtableEnumerator")
                    || (typeName == "System.Collections.Hashtable+KeyCollection"))
                {
                    return typeof(System.Collections.Hashtable).Assembly.GetType(typeName, true);
                }
                throw new SerializationException("Unknown Type.");
            }
        }

        /// <summary>
        /// Routes Regex and RegexOptions to custom surrogates. All other types fall back to the
        /// base SurrogateSelector, which with nothing registered returns null, leaving default
        /// handling.
        /// </summary>
        private class RegexSurrogateSelector : SurrogateSelector
        {
            /// <summary>
            /// One shared instance per surrogate is enough because neither holds any state.
            /// </summary>
            private static readonly ISerializationSurrogate _regexSurrogate = new RegexSurrogate();
            private static readonly ISerializationSurrogate _regexOptionsSurrogate = new RegexOptionsSurrogate();

            public override ISerializationSurrogate GetSurrogate(Type type, StreamingContext context,
                out ISurrogateSelector selector)
            {
                if (type == typeof(Regex))
                {
                    // Setting selector to this tells the formatter which selector supplied the
                    // surrogate.
                    selector = this;
                    return _regexSurrogate;
                }
                if (type == typeof(RegexOptions))
                {
                    selector = this;
                    return _regexOptionsSurrogate;
                }
                return base.GetSurrogate(type, context, out selector);
            }

            /// <summary>
            /// Used for reading only: GetObjectData throws, so a Regex can never be serialized
            /// through this selector. SetObjectData ignores obj and returns a new Regex built from
            /// the "pattern" and "options" entries.
            /// </summary>
            private class RegexSurrogate : ISerializationSurrogate
            {
                public void GetObjectData(object obj, SerializationInfo info, StreamingContext context)
                {
                    throw new NotSupportedException();
                }


                public object SetObjectData(object obj, SerializationInfo info, StreamingContext context,
                    ISurrogateSelector selector)
                {
                    // Enum.Parse accepts either names such as "IgnoreCase, Multiline" or numeric
                    // text. A missing entry, an unknown option name or an invalid pattern throws,
                    // and DeserializeStream wraps that.
                    return new Regex(info.GetString("pattern"),
                        (RegexOptions) Enum.Parse(typeof(RegexOptions), info.GetString("options")));
                }
            }

            /// <summary>
            /// Turns the stored integer straight into RegexOptions. There is no range check, so
            /// bits that are not defined options pass through unchanged.
            /// </summary>
            private class RegexOptionsSurrogate : ISerializationSurrogate
            {
                public void GetObjectData(object obj, SerializationInfo info, StreamingContext context)
                {
                    throw new NotSupportedException();
                }

                public object SetObjectData(
                    object obj, SerializationInfo info, StreamingContext context, ISurrogateSelector selector)
                {
                    return (RegexOptions) info.GetInt32("value");
                }
            }
        }

        /// <summary>
        /// The single exception type the deserialization helpers throw, so callers can catch one
        /// type for every load failure.
        /// </summary>
        public class ResourceLoadException : Exception
        {
            public ResourceLoadException(string message) : base(message)
            {
            }

            public ResourceLoadException(string message, Exception innerException) : base(message, innerException)
            {
            }
        }
        #endregion

        #region CalculatedHash
        /// <summary>
        /// Hashes the salt bytes followed by the UTF-16LE bytes of stringToHash with SHA-512 and
        /// returns the 64-byte digest as 88 Base64 characters. For example, salt "ab" and input "x"
        /// hash the four bytes 61 62 78 00, and the result ends in "==". The salt is encoded with
        /// Encoding.Default, so a non-ASCII salt hashes differently between runtimes or machines
        /// whose default encodings differ. A null argument throws from GetBytes.
        /// </summary>
        public static string ComputeSaltedHash(string stringToHash, string salt)
        {
            int saltedPasswordMode = 1;
            string hashingAlgorithm = "sha512";                
            // Encodes the salt bytes as Base64 only to decode them back unchanged on the line that
            // builds saltedStringToHashBytes.
            string saltedStringToHash =  Convert.ToBase64String(Encoding.Default.GetBytes(salt));

            if (saltedPasswordMode == 0)
            {
                return stringToHash;
            }

            // Encoding.Unicode is UTF-16 little-endian, so each character adds two bytes after the
            // salt.
            byte[] stringToHashBytes = Encoding.Unicode.GetBytes(stringToHash);              
            byte[] saltedStringToHashBytes = Convert.FromBase64String(saltedStringToHash);
            byte[] stringWithSaltBytes = new byte[saltedStringToHashBytes.Length + stringToHashBytes.Length];

            Buffer.BlockCopy(
                saltedStringToHashBytes, 0, 
                stringWithSaltBytes, 0, saltedStringToHashBytes.Length);
            Buffer.BlockCopy(
                stringToHashBytes, 0, 
                stringWithSaltBytes, saltedStringToHashBytes.Length, stringToHashBytes.Length);

            byte[] stringWithSaltHash;

            if ( saltedPasswordMode == 1 )
            {
                // Looks the algorithm up by name; Create returns null for an unrecognized name,
                // which the next check turns into an exception.
                HashAlgorithm hash = HashAlgorithm.Create(hashingAlgorithm);

                if (hash == null)
                {
                    throw new Exception("The implementation type of HashAlgorithm is invalid.");
                }

                stringWithSaltHash = hash.ComputeHash(stringWithSaltBytes);
            }
            else
            {
                stringWithSaltHash = stringWithSaltBytes;
            }

            return Convert.ToBase64String(stringWithSaltHash);
        }
        #endregion

        #region SNMP
        /// <summary>
        /// Frame 0 is this method and frame 1 is its immediate caller. The result is a leading
        /// space followed by "Namespace.Type.Method". If the JIT inlines the caller, the reported
        /// frame can be a different method.
        /// </summary>
        public static string GetCallerName()
        {
            string productName = "";
            StackTrace stackTrace = new StackTrace();
            StackFrame frame = stackTrace.GetFrame(1);
            string rtnString = frame.GetMethod().DeclaringType.FullName + "." + frame.GetMethod().Name;
            productName += " " + rtnString;
            return productName;
        }

        /// <summary>
        /// Encodes the string with Encoding.Default and writes each byte as uppercase hex without
        /// zero padding, joined by spacing. For example, "A\n" with " " gives "41 A". An empty
        /// string gives "", and a null string throws from GetBytes.
        /// </summary>
        public static string BytesToDelimitedString(string str, string spacing)
        {
            string retStr = "";
            byte[] asciiChars = Encoding.Default.GetBytes(str);

            if (asciiChars.Length != 0)
            {
                string[] hexStrings = new string[asciiChars.Length];
                for (int i = 0; i < hexStrings.Length; i++)
                {
                    hexStrings[i] = String.Format("{0:X}", asciiChars[i]);
                }
                retStr = String.Join(spacing, hexStrings);
            }
            return retStr;
        }

        /// <summary>
        /// Removes spaces, parses the rest with the given styles, and returns the eight bytes in
        /// machine byte order. For example, "01 00" with HexNumber parses to 256, which is 00 01 00
        /// 00 00 00 00 00 on little-endian hardware. Bad text throws FormatException, and values
        /// above UInt64.MaxValue throw OverflowException.
        /// </summary>
        public static byte[] ParseUInt64Bytes(string str, System.Globalization.NumberStyles styles)
        {
            str = str.Replace(" ", "");
            ulong value = UInt64.Parse(str, styles);
            return BitConverter.GetBytes(value);
        }

        /// <summary>
        /// Treats single-space-separated tokens such as "0x53 0x4E" as UTF-32 code points and joins
        /// the characters, giving "SN" here. The first token without a 0x-hex match makes the
        /// method return the input unchanged. That includes the empty token between two consecutive
        /// spaces and an empty input. The regex is unanchored, so a token like "a0x41" passes the
        /// check and then fails in Convert.ToInt32 with FormatException. Code points outside the
        /// Unicode range make ConvertFromUtf32 throw; both kinds of exception propagate to the
        /// caller.
        /// </summary>
        public static string DecodeCodePoints(string hexString)
        {
            string secureString = "";
            string[] splitString = hexString.Split((char)32);
            foreach (string str in splitString)
            {
                Regex r = new Regex("0[xX][a-fA-F0-9]+");
                if (r.IsMatch(str))
                {
                    int value = Convert.ToInt32(str, 16);
                    secureString += Char.ConvertFromUtf32(value);
                }
                else
                {
                    return hexString;
                }
            }
            // Drops one leading character per pass while PrinterAuditData.SuffixPattern still
            // matches the string, so whatever that pattern tests must stop matching as the string
            // shortens.
            while (PrinterAuditData.SuffixPattern.IsMatch(secureString))
            {
                secureString = secureString.Substring(1);
            }
            return secureString;
        }

        /// <summary>
        /// Turns a braced byte list such as "{0x48 0x69}" into text with the given decoder, giving
        /// "Hi" in ASCII. The input comes back unchanged when it is not in braced form, or when it
        /// matches commaSeparated. That pattern requires two or more comma-terminated numbers from
        /// 0 to 199, such as "12,34,", optionally followed by a tail of exactly 22 characters. Any
        /// exception from conversion or decoding is swallowed, and the input is returned as is.
        /// </summary>
        public static string DecodeRegexBytes(string hexStringElement, Encoding ByteTextDecoder)
        {
            string responseString = hexStringElement;
            Regex onlyBraces = new Regex(@"^(?:(?:(?:\s)*)?\{(?:\s)*(?<bytes>(?:0x[0-9a-fA-F]{2}(?:\s)?)+)(?:\s)*\})$");
            Regex commaSeparated = new Regex(@"^(?:(?:(?:\s)*)?(?<bytes>1?[0-9]{1,2},){2,}?(?:......................)?)$");
            try
            {
                // Lowercasing lets "0X48" match the lowercase "0x" in the pattern. The comma test
                // below uses the original text because digits and commas do not change case.
                Match match = onlyBraces.Match(hexStringElement.ToLower());
                // Each byte in the braced pattern may be followed by at most one whitespace
                // character, so two spaces between bytes make the match fail and the input is
                // returned unchanged.
                if (!commaSeparated.IsMatch(hexStringElement))
                {
                    if (match.Success)
                    {
                        System.Collections.Generic.List<byte> bytes = new System.Collections.Generic.List<byte>();

                        foreach (Capture capture in match.Groups["bytes"].Captures)
                        {
                            // A capture can carry its trailing whitespace, hence the Trim;
                            // Convert.ToByte with base 16 accepts the "0x" prefix.
                            bytes.Add(Convert.ToByte(capture.Value.Trim(), 16));
                        }

                        responseString = ByteTextDecoder.GetString(bytes.ToArray());
                    }
                }
            }
            catch
            {

            }
            return responseString;
        }

        /// <summary>
        /// Acts only when valueObject is non-null and originalType is string, updating the caller's
        /// variable through ref. If oidResultValue contains the OID indicator, the value is decoded
        /// with DecodeCodePoints and its NUL characters are removed. A result exactly equal to
        /// "SN:" then becomes null. Any exception is swallowed, leaving whatever valueObject held
        /// at that point, which covers a null oidResultValue and decode failures.
        /// </summary>
        public static void NormalizeStringValue(string oidResultValue, Type originalType, ref object valueObject)
        {
            if (valueObject != null)
            {
                if (originalType == typeof(string))
                {
                    try
                    {
                        if (oidResultValue.Contains(OIDValues.OIDValuesIndicator))
                        {
                            string value = valueObject.ToString();
                            valueObject = (DecodeCodePoints(value).Replace("\0", ""));
                        }
                        // Ordinal, case-sensitive comparison: "sn:" or "SN: " stays as is.
                        if (valueObject.ToString().Equals("SN:"))
                        {
                            valueObject = null;
                        }
                    }
                    catch
                    {

                    }
                }
            }
        }
        #endregion

        #region Basic Stuff

        /// <summary>
        /// Builds delimited text with the current culture's list separator, so output differs by
        /// machine, for example "," or ";". Headers are column captions written without quoting. In
        /// data cells, DBNull becomes empty, double quotes are always doubled, and a cell is
        /// wrapped in quotes only if it contains the separator. With ",", the cells a,b and x"y
        /// become "a,b",x""y. Every line ends with "\n", and a null table gives "".
        /// </summary>
        public static string DataTableToCsv(DataTable dataTable, bool includeHeaderAsFirstRow)
        {
            if (dataTable == null)
            {
                return string.Empty;
            }
            var dtStringBuilder = new StringBuilder();
            char DEFAULT_CHAR = Convert.ToChar("\"");
            var separator = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator;
            var colLength = dataTable.Columns.Count;
            int rowsLength;
            // Check if need to include headers
            if (includeHeaderAsFirstRow)
            {
                for (var i = 0; i < colLength; i++)
                {
                    dtStringBuilder.Append(dataTable.Columns[i].Caption);
                    dtStringBuilder.Append(separator);
                }
                // Fix length if needed
                if (dtStringBuilder.Length >= separator.Length)
                {
                    // Removes the separator left after the last caption; the length guard keeps a
                    // zero-column table from producing a negative length.
                    dtStringBuilder.Length = dtStringBuilder.Length - separator.Length;
                }
                dtStringBuilder.Append("\n");
            }
            // Data area
            rowsLength = dataTable.Rows.Count;
            for (var r = 0; r < rowsLength; r++)
            {
                var rowData = dataTable.Rows[r];
                for (var i = 0; i < colLength; i++)
                {
                    if (!Convert.IsDBNull(rowData[i]))
                    {
                        // Only the separator triggers quoting; a value containing a quote or
                        // newline, but no separator, is written unquoted with its quotes doubled.
                        if (rowData[i].ToString().Contains(separator))
                        {
                            dtStringBuilder.Append(DEFAULT_CHAR);
                            dtStringBuilder.Append(rowData[i].ToString().Replace(DEFAULT_CHAR.ToString(), DEFAULT_CHAR.ToString() + DEFAULT_CHAR.ToString()));
                            dtStringBuilder.Append(DEFAULT_CHAR);
                        }
                        else
                        {
                            dtStringBuilder.Append(rowData[i].ToString().Replace(DEFAULT_CHAR.ToString(), DEFAULT_CHAR.ToString() + DEFAULT_CHAR.ToString()));
                        }
                    }
                    dtStringBuilder.Append(separator);
                }
                // Fix length if needed
                if (dtStringBuilder.Length >= separator.Length)
                {
                    // Trims the separator written after the row's last cell so each line has
                    // exactly colLength - 1 separators.
                    dtStringBuilder.Length = dtStringBuilder.Length - separator.Length;
                }
                dtStringBuilder.Append("\n");

            }
            return dtStringBuilder.ToString();
        }

        /// <summary>
        /// Renders an audit record as "Field,value" lines in three passes: the 16 listed key
        /// fields, then every other top-level key, skipping null values in both passes. Finally,
        /// every entry of every sub-group is written, including nulls, which appear as an empty
        /// value after the comma. Values are neither quoted nor escaped, so a comma inside a value
        /// splits that line. The text ends with an extra "\n", and a null record throws
        /// NullReferenceException.
        /// </summary>
        public static string FlattenAuditData(PrinterAuditData printerAuditDataObj)
        {

            // Used only as a key set: its values are never read, and its keys decide which fields
            // go first and are skipped in the second pass.
            Dictionary<AuditField, string> criticalAuditPropertiesList = new Dictionary<AuditField, string>();
            criticalAuditPropertiesList[AuditField.Manufacturer] = null;
            criticalAuditPropertiesList[AuditField.FullModelName] = null;
            criticalAuditPropertiesList[AuditField.FullOriginalModelName] = null;
            criticalAuditPropertiesList[AuditField.DeviceIP] = null;
            criticalAuditPropertiesList[AuditField.DeviceSerial] = null;
            criticalAuditPropertiesList[AuditField.ProductSKU] = null;
            criticalAuditPropertiesList[AuditField.VendorSKU] = null;
            criticalAuditPropertiesList[AuditField.MeterType] = null;
            criticalAuditPropertiesList[AuditField.PrintedReports] = null;
            criticalAuditPropertiesList[AuditField.ManufacturerUplift] = null;
            criticalAuditPropertiesList[AuditField.ApplicationVersion] = null;
            criticalAuditPropertiesList[AuditField.LocalParserVersion] = null;
            criticalAuditPropertiesList[AuditField.FinisherAttached] = null;
            criticalAuditPropertiesList[AuditField.FinisherType] = null;
            criticalAuditPropertiesList[AuditField.TonerCoverage] = null;
            criticalAuditPropertiesList[AuditField.PagesCount] = null;
            string toCSV = "";
            foreach (var item in criticalAuditPropertiesList.Keys)
            {
                if (printerAuditDataObj[item] != null)
                {
                    toCSV += item.ToString() + "," + printerAuditDataObj[item]?.ToString() + System.Environment.NewLine;
                }
            }

            foreach (var item in printerAuditDataObj.Keys)
            {
                if (!criticalAuditPropertiesList.ContainsKey(item))
                {
                    if (printerAuditDataObj[item] != null)
                    {
                        toCSV += item.ToString() + "," + printerAuditDataObj[item]?.ToString() + System.Environment.NewLine;
                    }
                }
            }
            // Each sub-group value is a sequence of dictionaries; every key from each is written,
            // so repeated keys across entries produce repeated lines.
            foreach (var oldGroup in printerAuditDataObj.SubGroups)
            {
                var subData = oldGroup.Value;
                foreach (var itemDic in subData)
                {
                    foreach (var item in itemDic.Keys)
                    {
                        toCSV += item.ToString() + "," + itemDic[item]?.ToString() + System.Environment.NewLine;
                    }
                }
            }

            return toCSV + "\n";
        }

        /// <summary>
        /// Does nothing for a null dictionary. Otherwise it serializes the whole dictionary to
        /// etc\stuffedcartridges.xml under the current working directory, creating the folder if
        /// needed and overwriting any previous XML. When addToFallBackResults is true, it also
        /// appends one CSV line per non-null cartridge to etc\stuffedcartridges.csv. Rows build up
        /// across calls, and a header line comes from the first item only when the CSV file does
        /// not exist yet.
        /// </summary>
        public static void SaveCartridges(SerializableDictionary<string, StuffedCartridge> stuffedCartridgesFound, bool addToFallBackResults)
        {
            if (stuffedCartridgesFound != null)
            {
                var enginerFolderPath = @".\etc\";
                if (!Directory.Exists(enginerFolderPath))
                {
                    Directory.CreateDirectory(enginerFolderPath);
                }
                // The path is relative, so it resolves against the process working directory, not
                // the base directory GetRuntimeData uses.
                var file = XmlWriter.Create(enginerFolderPath + "stuffedcartridges.xml");
                var xSer = new XmlSerializer(typeof(SerializableDictionary<string, StuffedCartridge>));
                xSer.Serialize(file, stuffedCartridgesFound);
                file.Close();
                if (addToFallBackResults)
                {
                    string stuffedCatridgeCSVFilePath = @enginerFolderPath + "stuffedcartridges.csv";
                    foreach (var item in stuffedCartridgesFound.Values)
                    {
                        if (item != null)
                        {
                            // Checked for every item, but true only before the first write, so the
                            // header appears once per file.
                            if (!File.Exists(stuffedCatridgeCSVFilePath))
                            {
                                File.AppendAllText(stuffedCatridgeCSVFilePath, item.JoinPropertyNames() + "\n");
                            }
                            File.AppendAllText(stuffedCatridgeCSVFilePath, item.JoinPropertyValues() + "\n");
                        }
                    }

                }
            }
        }


        /// <summary>
        /// Returns true when any of FullModelName, OriginalModelName or ModelName is non-null. It
        /// returns false when all three are null or the record is null.
        /// </summary>
        public static bool HasRestrictedFields(PrinterAuditData auditDataObj)
        {
            if (auditDataObj != null)
            {
                if (auditDataObj[AuditField.FullModelName] == null && auditDataObj[AuditField.OriginalModelName] == null && auditDataObj[AuditField.ModelName] == null)
                {
                    return false;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Same test as HasRestrictedFields with FullOriginalModelName added: true when any of the
        /// four model-name fields is set, and false for a null record.
        /// </summary>
        public static bool IsSparseRecord(PrinterAuditData auditDataObj)
        {
            if (auditDataObj != null)
            {
                if (auditDataObj[AuditField.FullModelName] == null && auditDataObj[AuditField.FullOriginalModelName] == null && auditDataObj[AuditField.ModelName] == null && auditDataObj[AuditField.OriginalModelName] == null)
                {
                    return false;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// The ErrorCode field must hold a boxed int: a null value throws NullReferenceException
        /// and another boxed type throws InvalidCastException. The method returns true only for the
        /// seven listed error codes.
        /// </summary>
        public static bool IsCategoryOfInterest(PrinterAuditData auditDataObj)
        {
            int currentAuditDataReturnCode = (int)auditDataObj[AuditField.ErrorCode];
            if ((currentAuditDataReturnCode == ErrorCodes.AUDIT_SNMP_ERROR) ||
                (currentAuditDataReturnCode == ErrorCodes.AUDIT_SNMP_MALFORMED_ERROR) ||
                (currentAuditDataReturnCode == ErrorCodes.AUDIT_RESPONSE_INVALID_VENDOR_DRIVERNAME) ||
                (currentAuditDataReturnCode == ErrorCodes.AUDIT_RESPONSE_INVALID_NO_MODEL) ||
                (currentAuditDataReturnCode == ErrorCodes.SCAN_RESPONSE_V2C_INVALID_MODEL_NAME) ||
                (currentAuditDataReturnCode == ErrorCodes.SCAN_RESPONSE_G5_INVALID_MODEL_NAME) ||
                (currentAuditDataReturnCode == ErrorCodes.AUDIT_RESPONSE_G5_INVALID_MODEL_NAME))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns false for a null record, a missing ErrorMessages key or a null message.
        /// Otherwise it lowercases the messages and checks a phrase that depends on vendorKey:
        /// "kyo..." keys look for "illegal vendor data is mentioned", and "xrx..." keys look for
        /// "br36". Other prefixes give false, and a null vendorKey throws once the record checks
        /// pass.
        /// </summary>
        public static bool MatchesModelPrefix(string vendorKey, PrinterAuditData printerAuditDataObj)
        {
            if (printerAuditDataObj == null || !printerAuditDataObj.ContainsKey(AuditField.ErrorMessages) || printerAuditDataObj[AuditField.ErrorMessages] == null)
            {
                return false;
            }
            string errorMassages = printerAuditDataObj[AuditField.ErrorMessages].ToString().ToLower();
            if (vendorKey.StartsWith("kyo"))
            {
                return errorMassages.Contains("illegal vendor data is mentioned");
            }
            if (vendorKey.StartsWith("xrx"))
            {
                return errorMassages.Contains("br36");
            }
            return false;
        }

        /// <summary>
        /// True for any key starting with "kyo_"; keys starting with "kyo_2" already satisfy the
        /// first test.
        /// </summary>
        public static bool IsPrefixedSpecialCode(string vendorKey)
        {
            if (vendorKey.StartsWith("kyo_") || vendorKey.StartsWith("kyo_2"))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends a single GET with a fresh cookie container, no redirect following and a timeout
        /// given in milliseconds. It returns the whole body decoded with the encoding named by the
        /// response's CharacterSet. An unrecognized charset name makes GetEncoding throw
        /// ArgumentException, and network failures and timeouts reach the caller as WebException.
        /// </summary>
        public static string DownloadPageText(string uri_0, int timeout_5)
        {
            CookieContainer cookieJar = new CookieContainer();
            HttpWebRequest clientRequest = (HttpWebRequest)WebRequest.Create(uri_0);

            clientRequest.KeepAlive = true;
            clientRequest.CookieContainer = cookieJar;
            clientRequest.PreAuthenticate = false;
            clientRequest.AllowAutoRedirect = false;
            clientRequest.Timeout = timeout_5;

            using (HttpWebResponse clientResponse = (HttpWebResponse)clientRequest.GetResponse())
            {
                Encoding encoding = Encoding.GetEncoding( clientResponse.CharacterSet);
                using (Stream stream = clientResponse.GetResponseStream())
                {
                    using (StreamReader readerStream = new StreamReader(stream, encoding))
                    {
                        return readerStream.ReadToEnd();
                    }
                }
            }
        }

        /// <summary>
        /// xPathExpress is a composite format string with index placed into {0}; for example
        /// "//pudre:Counter[{0}]" with 2 becomes "//pudre:Counter[2]". Literal braces in the XPath
        /// must therefore be doubled. It returns the InnerText of the first matching node. It
        /// returns null when nothing matches, and also when the XML, the format string or the XPath
        /// fails, since every exception is swallowed.
        /// </summary>
        public static string SelectXmlValue(string xPathExpress, string xmlPayload, int index)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                // A null resolver stops LoadXml from resolving external DTDs or entities, so
                // parsing never reaches the network or file system.
                doc.XmlResolver = null;
                doc.LoadXml(xmlPayload);
                XmlNode root = doc.DocumentElement;
                XmlNamespaceManager nsmgr = new XmlNamespaceManager(doc.NameTable);
                // Expressions can use only the prefixes "pudre" and "wp", each bound to its fixed
                // URI here; any other prefix makes SelectNodes throw, which yields null.
                nsmgr.AddNamespace("pudre", "http://www.xerox.com/pudre");
                nsmgr.AddNamespace("wp", "http://schemas.microsoft.com/winfx/2006/xaml/presentation");

                XmlNodeList nodes = root.SelectNodes(string.Format(xPathExpress, index), nsmgr);

                foreach (XmlNode node in nodes)
                {
                    return node.InnerText;
                }
            }
            catch (Exception )
            {

            }
            return null;
        }

        /// <summary>
        /// Returns true only when all of the following hold: the key is longer than four characters
        /// and is not a key in SNMPEndPoints.AvailableEndPoints. The key also must not contain
        /// "_FLEET" in any case, and must not be made entirely of '0' or entirely of '?'. For
        /// example, "00000" and "ab_fleet1" give false, while "ABCDE" gives true unless it is a
        /// known endpoint.
        /// </summary>
        public static bool IsPlausibleIdentifier(string vendorKey)
        {
            if (!string.IsNullOrEmpty(vendorKey))
            {
                if (vendorKey.Length > 4 && !SNMPEndPoints.AvailableEndPoints.ContainsKey(vendorKey))
                {
                    if (!vendorKey.ToUpper().Contains("_FLEET"))
                    {
                        if (ConsistsOnlyOf(vendorKey.ToUpper(), '0') == false && ConsistsOnlyOf(vendorKey, '?') == false)
                        {
                            return (ConsistsOnlyOf(vendorKey, '0') == false);
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// An empty string returns true, since no character differs; a null string throws
        /// NullReferenceException.
        /// </summary>
        public static bool ConsistsOnlyOf(string text, char testChar)
        {
            for (int i = 0; i < text.Length; i++)
            {
                if (!text[i].Equals(testChar))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Returns -1 when the field is absent from PrinterAuditData.AllKeys.
        /// </summary>
        public static int IndexOfAuditField(AuditField FieldToReplace)
        {
            return Array.IndexOf(PrinterAuditData.AllKeys, FieldToReplace);
        }

        /// <summary>
        /// Assumes FieldTypes is indexed in the same order as AllKeys; a field missing from AllKeys
        /// gives index -1, and the lookup throws IndexOutOfRangeException.
        /// </summary>
        internal static Type GetAuditFieldType(AuditField FieldToReplace)
        {
            int verifiedFinStatusFieldIndex = IndexOfAuditField(FieldToReplace);
            return PrinterAuditData.FieldTypes[verifiedFinStatusFieldIndex];
        }

        /// <summary>
        /// Keeps the first tailLength characters and replaces the rest with '*'. For example,
        /// "ABC12345" with 3 gives "ABC*****". Null or empty input gives "", and a string shorter
        /// than tailLength comes back unchanged. A string exactly tailLength long also comes back
        /// unchanged, with no stars added.
        /// </summary>
        public static string MaskAllButLast(string stringToMask, int tailLength = 3)
        {
            if (string.IsNullOrEmpty(stringToMask))
            {
                return string.Empty;
            }
            if (stringToMask.Length < tailLength)
            {
                return stringToMask;
            }
            return stringToMask.Substring(0, tailLength) + "".PadLeft(stringToMask.Length - tailLength, '*');
        }


        #endregion
    }
}

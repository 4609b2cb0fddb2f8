/*
 * Cleans up and fills in printer audit records through two IDeviceProbe implementations that share
 * the TryReadDevice signature. AuditValueNormalizer rewrites the Model field in place: it drops a
 * leading manufacturer word, maps the model through an alias table loaded from an embedded
 * resource, strips the manufacturer word again, then removes a captured code for special device
 * codes. SnmpAuditProbe collects the fields that are missing or hold a stored marker value, finds
 * a TCP port from the manufacturer and model, and sends one text command per field, parsing each
 * reply with a regex. Both probes catch and log exceptions instead of throwing them, and they read
 * their lookup tables once, in static initializers.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Serialization;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using IXMEBEX.Edge.Common;
using IXMEBEX.Fallback.Onsite.Common;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
namespace PrinterAudit {
    internal sealed class AuditValueNormalizer : IDeviceProbe {
        /// <summary>
        /// Maps an uppercased model name to its replacement. It is filled once in the static
        /// constructor and only read after that.
        /// </summary>
        private static readonly StringDictionary modelAliases;
        private ILogger EventLogger;
        /// <summary>
        /// Reads the embedded resource line by line. A missing resource or a repeated key makes
        /// StringDictionary.Add or the reader throw, so the type fails to initialize.
        /// </summary>
        static AuditValueNormalizer() {
            modelAliases = new StringDictionary();
            using (Stream stream = typeof(AuditValueNormalizer).Assembly.GetManifestResourceStream(PrinterAuditHelpers.ScanSettingsName + EncodedStrings.DecodeString(12923))) {
                using (StreamReader reader = new StreamReader(stream)) {
                    while (true) {
                        string line = reader.ReadLine();
                        if (line == null) {
                            break;
                        }
                        // The separator array's size, slot and character all come from embedded
                        // data.
                        char[] separators = new char[EmbeddedData.ReadInt32(4827)];
                        separators[EmbeddedData.ReadInt32(4831)] = (char)EmbeddedData.ReadInt32(4835);
                        string[] parts = line.Split(separators);
                        // The key is one split part, uppercased. The value is one of two parts,
                        // chosen by whether the line split into a stored number of parts.
                        modelAliases.Add(parts[EmbeddedData.ReadInt32(4839)].ToUpper(), parts.Length == EmbeddedData.ReadInt32(4843) ? parts[EmbeddedData.ReadInt32(4851)] : parts[EmbeddedData.ReadInt32(4847)]);
                    }
                }
            }
        }
        internal AuditValueNormalizer(ILogger eventLogger) {
            this.EventLogger = eventLogger;
        }
        /// <summary>
        /// For example, "abc" with no alias returns "ABC". With an alias, the alias is returned,
        /// also uppercased. A null model stays null.
        /// </summary>
        private static string NormalizeModel(string model) {
            if (model == null) {
                return null;
            }
            string alias = modelAliases[model.ToUpper()];
            if (alias == null) {
                return model.ToUpper();
            }
            return alias.ToUpper();
        }
        /// <summary>
        /// Leaves the record untouched unless both Manufacturer and Model hold strings.
        /// </summary>
        private static void StripManufacturerPrefix(PrinterAuditData auditData) {
            string manufacturer = auditData[AuditField.Manufacturer] as string;
            string model = auditData[AuditField.Model] as string;
            if (manufacturer == null || model == null) {
                return;
            }
            char[] separators = new char[EmbeddedData.ReadInt32(4751)];
            separators[EmbeddedData.ReadInt32(4755)] = (char)EmbeddedData.ReadInt32(4759);
            string[] words = model.Split(separators);
            // Leading words are dropped only when the model has more words than a stored count and
            // the chosen word equals the manufacturer, ignoring case.
            if (words.Length > EmbeddedData.ReadInt32(4763)) {
                if (manufacturer.ToUpper() == words[EmbeddedData.ReadInt32(4767)].ToUpper()) {
                    auditData[AuditField.Model] = string.Join(EncodedStrings.DecodeString(4503), words, EmbeddedData.ReadInt32(4775), words.Length - EmbeddedData.ReadInt32(4779));
                }
            }
            // Reads Model again because the join above may have replaced it.
            model = auditData[AuditField.Model] as string;
            string lowerModel = model.ToLower();
            // The search runs on a lowercased copy, but Substring takes from the original text.
            // The kept part starts at the last occurrence of the marker and includes it.
            if (lowerModel.StartsWith(EncodedStrings.DecodeString(12704))) {
                if (lowerModel.Contains(EncodedStrings.DecodeString(12715))) {
                    int index = lowerModel.LastIndexOf(EncodedStrings.DecodeString(12715));
                    auditData[AuditField.Model] = model.Substring(index);
                }
            }
        }
        /// <summary>
        /// Changes auditData in place. A cancelled token is logged and returns its own stored
        /// result before anything is modified.
        /// </summary>
        bool IDeviceProbe.TryReadDevice(IOnsiteSnmp snmp, string address, PrinterAuditData auditData, int timeout, string deviceCode, string[] communities, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> rawValues, CancellationToken cancellationToken) {
            try {
                if (cancellationToken.IsCancellationRequested) {
                    EventLogger.Log(LogLevel.Info, EncodedStrings.DecodeString(12732), Array.Empty<object>());
                    return EmbeddedData.ReadInt32(4795) != 0;
                }
                if (auditData != null) {
                    StripManufacturerPrefix(auditData);
                    auditData[AuditField.Model] = NormalizeModel(auditData[AuditField.Model] as string);
                    // Runs a second time because the alias value may itself begin with the
                    // manufacturer word.
                    StripManufacturerPrefix(auditData);
                    CleanSpecialCodeModel(deviceCode, auditData);
                }
            } catch (Exception ex) {
                // Errors are logged, not rethrown. Execution then falls through to the same stored
                // result as the normal path.
                EventLogger.Log(LogLevel.Error, string.Format(EncodedStrings.DecodeString(10312), ex), Array.Empty<object>());
            }
            return EmbeddedData.ReadInt32(4811) != 0;
        }
        /// <summary>
        /// Only acts for device codes that IsPrefixedSpecialCode accepts and when Model is a
        /// string.
        /// </summary>
        private void CleanSpecialCodeModel(string deviceCode, PrinterAuditData auditData) {
            if (PrinterAuditHelpers.IsPrefixedSpecialCode(deviceCode)) {
                string model = auditData[AuditField.Model] as string;
                if (model == null) {
                    return;
                }
                // Builds a new Regex on every call, with options taken from embedded data.
                Regex pattern = new Regex(EncodedStrings.DecodeString(12859), (RegexOptions)EmbeddedData.ReadInt32(4819));
                Match match = pattern.Match(model);
                if (match.Success) {
                    string code = match.Groups[EncodedStrings.DecodeString(12914)].Value;
                    if (!string.IsNullOrEmpty(code)) {
                        // Replace removes every occurrence of the captured code, not just the
                        // matched one.
                        model = model.Replace(code, "");
                        auditData[AuditField.Model] = model;
                    }
                }
            }
        }
    }
    internal sealed class SnmpAuditProbe : IDeviceProbe {
        private ILogger EventLogger;
        internal SnmpAuditProbe(ILogger eventLogger) {
            this.EventLogger = eventLogger;
        }
        /// <summary>
        /// Indexed by word count, so each table holds keys made of that many words.
        /// </summary>
        private static readonly Hashtable[] portLookupTables = PrinterAuditHelpers.LoadEmbeddedResource<Hashtable[]>(string.Concat(PrinterAuditHelpers.ScanSettingsName, EncodedStrings.DecodeString(13174)));
        /// <summary>
        /// Maps an AuditField key to an object array that holds a command string and a Regex.
        /// </summary>
        private static readonly Hashtable fieldQueries = PrinterAuditHelpers.LoadEmbeddedResource<Hashtable>(string.Concat(PrinterAuditHelpers.ScanSettingsName, EncodedStrings.DecodeString(13205)));
        /// <summary>
        /// Tries word prefixes of the uppercased key. count starts at the smaller of the word count
        /// and the table count, so 3 words with 5 tables starts at 3, and it is lowered by a stored
        /// step.
        /// </summary>
        private static object FindPort(string modelKey) {
            string upperKey = modelKey.ToUpper();
            char[] separators = new char[EmbeddedData.ReadInt32(4855)];
            separators[EmbeddedData.ReadInt32(4859)] = (char)EmbeddedData.ReadInt32(4863);
            string[] words = upperKey.Split(separators);
            for (int count = Math.Min(words.Length, portLookupTables.Length); count > EmbeddedData.ReadInt32(4903); count -= EmbeddedData.ReadInt32(4899)) {
                Hashtable table = portLookupTables[count - EmbeddedData.ReadInt32(4867)];
                if (table != null) {
                    // Builds the lookup key by joining count words, starting from a stored index.
                    object entry = table[string.Join(EncodedStrings.DecodeString(4503), words, EmbeddedData.ReadInt32(4871), count)];
                    if (entry != null) {
                        string entryText = (string)entry;
                        char[] entrySeparators = new char[EmbeddedData.ReadInt32(4875)];
                        entrySeparators[EmbeddedData.ReadInt32(4879)] = (char)EmbeddedData.ReadInt32(4883);
                        string[] parts = entryText.Split(entrySeparators);
                        // An entry that splits into a stored number of parts with a stored marker
                        // part means no port for that model.
                        if (parts.Length == EmbeddedData.ReadInt32(4887)) {
                            if (parts[EmbeddedData.ReadInt32(4891)].Equals(EncodedStrings.DecodeString(12960))) {
                                return null;
                            }
                        }
                        return parts[EmbeddedData.ReadInt32(4895)];
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Each distinct command goes over the socket at most once per connection. Later fields
        /// that share the command reuse the cached reply.
        /// </summary>
        private static string QueryField(Socket socket, object[] query, StringDictionary responseCache, byte[] buffer) {
            string command = (string)query[EmbeddedData.ReadInt32(4907)];
            string response = responseCache[command];
            Regex pattern;
            Match match;
            if (response == null) {
                socket.Send(Encoding.ASCII.GetBytes(string.Format(EncodedStrings.DecodeString(12981), command)));
                int received = socket.Receive(buffer);
                // Only a single Receive call is made. The reply is whatever arrived in that read,
                // capped at the buffer length and decoded as ASCII.
                response = Encoding.ASCII.GetString(buffer, EmbeddedData.ReadInt32(4911), received);
                responseCache[command] = response;
            }
            pattern = (Regex)query[EmbeddedData.ReadInt32(4915)];
            match = pattern.Match(response);
            if (match.Success) {
                // Returns the named group of the first match, or null when the regex does not
                // match.
                return match.Groups[EncodedStrings.DecodeString(12330)].Value;
            }
            return null;
        }
        bool IDeviceProbe.TryReadDevice(IOnsiteSnmp snmp, string address, PrinterAuditData auditData, int timeout, string deviceCode, string[] communities, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> rawValues, CancellationToken cancellationToken) {
            try {
                if (cancellationToken.IsCancellationRequested) {
                    EventLogger.Log(LogLevel.Info, EncodedStrings.DecodeString(13042), Array.Empty<object>());
                    return EmbeddedData.ReadInt32(4923) != 0;
                }
                if (auditData != null) {
                    // A field is queued if the record has it and its value is null, or a boxed int
                    // equal to the stored marker. A string value never equals an int, so it is
                    // always kept.
                    Queue pendingFields = new Queue(fieldQueries.Count);
                    foreach (object key in fieldQueries.Keys) {
                        AuditField field = (AuditField)Enum.Parse(typeof(AuditField), key.ToString());
                        if (auditData.HasField(field)) {
                            if (auditData[field] != null) {
                                int unknownValue = EmbeddedData.ReadInt32(4927);
                                if (!unknownValue.Equals(auditData[field])) {
                                    continue;
                                }
                            }
                            pendingFields.Enqueue(field);
                        }
                    }
                    // With nothing to fill, the method returns before any port lookup or
                    // connection.
                    if (pendingFields.Count == 0) {
                        return EmbeddedData.ReadInt32(4931) != 0;
                    }
                    string model = auditData[AuditField.Model] as string;
                    // Needs a Manufacturer field and a string Model. A null manufacturer value
                    // makes the key the model alone.
                    if (!auditData.HasField(AuditField.Manufacturer) || model == null) {
                        return EmbeddedData.ReadInt32(4943) != 0;
                    }
                    string manufacturer = auditData[AuditField.Manufacturer] as string;
                    string modelKey = manufacturer == null ? model : string.Format(EncodedStrings.DecodeString(13159), manufacturer, model);
                    object port = FindPort(modelKey);
                    if (port == null) {
                        return EmbeddedData.ReadInt32(4951) != 0;
                    }
                    // The socket is disposed after all queries, whether or not they succeeded.
                    using (Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)) {
                        try {
                            // The timeout argument is scaled by a stored multiplier, because
                            // ReceiveTimeout is measured in milliseconds.
                            socket.ReceiveTimeout = timeout * EmbeddedData.ReadInt32(4967);
                            // Connects to snmp.IPAddress at the looked-up port. The port string is
                            // converted with Convert.ToInt32.
                            socket.Connect(new IPEndPoint(snmp.IPAddress, Convert.ToInt32(port)));
                            StringDictionary responseCache = new StringDictionary();
                            byte[] buffer = new byte[EmbeddedData.ReadInt32(4971)];
                            // A socket or parse failure jumps to the empty catch. Fields filled
                            // before the failure keep their new values, and later fields are
                            // skipped.
                            foreach (AuditField field in pendingFields) {
                                // The query table is indexed with the field boxed as Int16, so
                                // that entry must be keyed by a short.
                                string value = QueryField(socket, (object[])fieldQueries[Convert.ToInt16(field)], responseCache, buffer);
                                if (value != null) {
                                    auditData[field] = value;
                                }
                            }
                        } catch {
                        }
                    }
                }
            } catch (Exception ex) {
                // Outer errors are logged in the same format as the normalizer's.
                EventLogger.Log(LogLevel.Error, string.Format(EncodedStrings.DecodeString(10312), ex), Array.Empty<object>());
            }
            return EmbeddedData.ReadInt32(4979) != 0;
        }
    }
}

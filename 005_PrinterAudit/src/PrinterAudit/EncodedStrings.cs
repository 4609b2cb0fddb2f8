using System;
using System.IO;
using System.Reflection;

namespace PrinterAudit
{
	internal class EncodedStrings
	{
		internal static readonly byte[] encodedPayload;

		static EncodedStrings()
		{
			if (encodedPayload == null)
			{
				string resourceName = "RENBLkZhbGxiYWNrLk9uc2l0ZS5FbmdpbmUk";
				byte[] nameBytes = Convert.FromBase64String(resourceName);
				resourceName = System.Text.Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length);
				Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName);
				encodedPayload = StreamDecoder.Decode(97, stream);
			}
		}

		public EncodedStrings()
		{
		}

		internal static string DecodeString(int offset)
		{
			int length = 0;
			// a single-byte length prefix, below 128
			if ((encodedPayload[offset] & 0x80) == 0)
			{
				length = encodedPayload[offset];
				offset++;
			}
			else
				// if the byte is binary 10xxxxxx
				if ((encodedPayload[offset] & 0x40) == 0)
			{
				length = ((encodedPayload[offset] & ~0x80) << 8);
				length |= encodedPayload[offset + 1];
				offset += 2;
			}
			else
			{
				length = ((encodedPayload[offset] & ~0xC0) << 24);
				length |= (encodedPayload[offset + 1] << 16);
				length |= (encodedPayload[offset + 2] << 8);
				length |= encodedPayload[offset + 3];
				offset += 4;
			}
			// constant empty strings are 1 byte, too.
			if (length < 1) {
				return String.Empty;
			}
			string text = System.Text.Encoding.Unicode.GetString(encodedPayload, offset, length);
			return string.Intern(text);
		}

		internal static string GetString2(int offset) => DecodeString(offset);
	}

	internal sealed class TimestampValueReader : ISnmpOperation, System.IDisposable
	{
		public TimestampValueReader() : base()
		{
		}

		object ISnmpOperation.ExecuteRequest(IXMEBEX.Fallback.Onsite.Common.Models.IOnsiteSnmp snmp, string oidPrefix, string oidSuffix, int timeout)
		{
			var variable = snmp.Get(oidPrefix + oidSuffix);
			if ((object)variable == null || (object)variable.Value == null) {
				throw new System.InvalidOperationException();
			}
			string text = ((object)variable.Value).ToString();
			return System.DateTime.ParseExact(text, EncodedStrings.DecodeString(12303), System.Globalization.CultureInfo.InvariantCulture);
		}

		void System.IDisposable.Dispose()
		{
		}
	}

	internal sealed class SnmpValueReader : ISnmpOperation, System.IDisposable
	{
		private WebSessionClient webClient;
		private readonly System.Collections.Specialized.StringDictionary responseCache = new System.Collections.Specialized.StringDictionary();

		public SnmpValueReader()
		{
		}

		internal static System.Collections.Hashtable OidTable = PrinterAuditHelpers.LoadEmbeddedResource<System.Collections.Hashtable>(PrinterAuditHelpers.ScanSettingsName + EncodedStrings.DecodeString(9739));

		object ISnmpOperation.ExecuteRequest(IXMEBEX.Fallback.Onsite.Common.Models.IOnsiteSnmp snmp, string oidPrefix, string oidSuffix, int timeout)
		{
			if (oidPrefix.Contains(EncodedStrings.DecodeString(3043)) || oidPrefix.Contains(EncodedStrings.DecodeString(2990))) {
				return null;
			}
			if (webClient == null) {
				webClient = new WebSessionClient();
			}
			char[] partSeparators = new char[EmbeddedData.ReadInt32(3839)];
			partSeparators[EmbeddedData.ReadInt32(3843)] = (char)EmbeddedData.ReadInt32(3847);
			string[] parts = oidSuffix.Split(partSeparators);
			System.Collections.Queue ports = new System.Collections.Queue(EmbeddedData.ReadInt32(3851));
			if (parts.Length == EmbeddedData.ReadInt32(3855)) {
				ports.Enqueue(EmbeddedData.ReadInt32(3859));
			}
			else
			{
				string portList = parts[EmbeddedData.ReadInt32(3863)];
				char[] portSeparators = new char[EmbeddedData.ReadInt32(3867)];
				portSeparators[EmbeddedData.ReadInt32(3871)] = (char)EmbeddedData.ReadInt32(3875);
				string[] portTexts = portList.Split(portSeparators);
				for (int index = EmbeddedData.ReadInt32(3879); index < portTexts.Length; index += EmbeddedData.ReadInt32(3883)) {
					ports.Enqueue(int.Parse(portTexts[index]));
				}
			}
			foreach (int port in ports) {
				try {
					object[] entry = (object[])OidTable[(object)parts[EmbeddedData.ReadInt32(3887)]];
					if (entry != null) {
						string[] urlTemplates = (string[])entry[EmbeddedData.ReadInt32(3891)];
						System.Text.RegularExpressions.Regex pattern = (System.Text.RegularExpressions.Regex)entry[EmbeddedData.ReadInt32(3895)];
						string page = null;
						for (int index = EmbeddedData.ReadInt32(3899); index < urlTemplates.Length; index += EmbeddedData.ReadInt32(3927)) {
							string url = string.Format(urlTemplates[index], new System.Net.IPEndPoint(snmp.IPAddress, port));
							string response = responseCache[url];
							if (response == null) {
								char[] urlSeparators = new char[EmbeddedData.ReadInt32(3903)];
								urlSeparators[EmbeddedData.ReadInt32(3907)] = (char)EmbeddedData.ReadInt32(3911);
								string[] urlParts = url.Split(urlSeparators);
								string postData = (urlParts.Length == EmbeddedData.ReadInt32(3915) ? urlParts[EmbeddedData.ReadInt32(3919)] : null);
								response = webClient.SendRequest(urlParts[EmbeddedData.ReadInt32(3923)], timeout, postData);
								responseCache[url] = response;
							}
							page = response;
						}
						if (page != null) {
							System.Text.RegularExpressions.Match match = pattern.Match(page);
							if (match.Success) {
								if (match.Groups[EncodedStrings.DecodeString(12330)].Captures.Count > EmbeddedData.ReadInt32(3931)) {
									double total = EmbeddedData.ReadDouble(3935);
									foreach (System.Text.RegularExpressions.Capture capture in match.Groups[EncodedStrings.DecodeString(12330)].Captures) {
										double value = EmbeddedData.ReadDouble(3943);
										if (double.TryParse(capture.Value, out value)) {
											total += value;
										}
									}
									return total;
								}
								return match.Groups[EncodedStrings.DecodeString(12330)].Value;
							}
						}
					}
				}
				catch (System.Net.WebException) {
				}
			}
			return null;
		}

		void System.IDisposable.Dispose()
		{
		}
	}
}

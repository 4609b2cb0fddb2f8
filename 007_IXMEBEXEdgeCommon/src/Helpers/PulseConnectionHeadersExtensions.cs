/*
 * Converts between a set of key/value headers and a PulseConnectionHeaders object holding version,
 * OS and edge id, matching the three X-Engine header names without regard to case. Reading passes
 * the version text through ExtractVersionNumber, and writing replaces any existing key that
 * differs only in case.
 */
using IXMEBEX.Edge.Common.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Helpers
{
	public static class PulseConnectionHeadersExtensions
	{
		public static PulseConnectionHeaders GetPulseConnectionHeaders(this IEnumerable<KeyValuePair<string, string>> values)
		{
			if (values == null)
			{
				throw new ArgumentNullException(nameof(values));
			}

			PulseConnectionHeaders result = new PulseConnectionHeaders();
			// A later duplicate of a header overwrites an earlier one, unknown headers are
			// ignored, and missing ones leave their property at its default.
			foreach (KeyValuePair<string, string> kvp in values)
			{
				if (kvp.Key.Equals("X-Engine-Version", StringComparison.InvariantCultureIgnoreCase))
				{
					result.Version = kvp.Value.ExtractVersionNumber();
				}
				else if (kvp.Key.Equals("X-Engine-OS", StringComparison.InvariantCultureIgnoreCase))
				{
					result.OS = kvp.Value;
				}
				else if (kvp.Key.Equals("X-Engine-EdgeId", StringComparison.InvariantCultureIgnoreCase))
				{
					result.EdgeId = kvp.Value;
				}
			}

			return result;
		}

		public static void Set(this IDictionary<string, string> headers, PulseConnectionHeaders values)
		{
			if (headers == null)
			{
				throw new ArgumentNullException(nameof(headers));
			}

			if (values == null)
			{
				throw new ArgumentNullException(nameof(values));
			}

			// The version is written in its ToString form.
			headers.SetCaseInsensitive("X-Engine-Version", values.Version.ToString());
			headers.SetCaseInsensitive("X-Engine-OS", values.OS);
			headers.SetCaseInsensitive("X-Engine-EdgeId", values.EdgeId);
		}

		private static void SetCaseInsensitive(this IDictionary<string, string> values, string key, string value)
		{
			// An existing "x-engine-os" is overwritten rather than a second "X-Engine-OS" being
			// added, which keeps one entry per header.
			key = values.Keys.FirstOrDefault(x => x.Equals(key, StringComparison.InvariantCultureIgnoreCase)) ?? key;
			values[key] = value;
		}
	}
}

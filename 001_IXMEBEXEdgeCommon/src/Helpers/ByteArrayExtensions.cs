/*
 * Turns a byte array into uppercase two-digit hex text joined by the delimiter, e.g. {0x0A, 0xFF}
 * with ":" gives "0A:FF"; null input gives null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Helpers
{
	internal static class ByteArrayExtensions
	{
		internal static string ToHexString(this byte[] value, string delimiter = "")
		{
			if (value == null)
			{
				return null;
			}

			IEnumerable<string> result = value.Select(singleByte => singleByte.ToString("x2").ToUpper());
			return String.Join(delimiter, result);
		}
	}
}

/*
 * Serializable colorant enum numbered from zero, with other as 0 and black as 9.
 */
using System;

namespace IXMEBEX.Fallback.Onsite.Common.ScanData
{
	[Serializable]
	public enum ISO10180ColorantValues
	{
		other,
		unknown,
		white,
		red,
		green,
		blue,
		cyan,
		magenta,
		yellow,
		black
	}
}

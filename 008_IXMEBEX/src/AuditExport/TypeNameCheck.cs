/*
 * The check's result is true when the runtime name of TypeNameCheck differs from the string
 * returned for index 28; its display name comes from index 1.
 */
using IXMEBEX.Edge.Common;

namespace AuditExport
{
	public class TypeNameCheck : ObfuscationCheck
	{
		public TypeNameCheck()
		{
		}

		public override string FriendlyName => c88adbdd30f4188a037e7890722bd5aab.c85148a9403e6ab94c72458cb0bc361bf(1);

		protected override bool IsObfuscated()
		{
			return typeof(TypeNameCheck).Name != c88adbdd30f4188a037e7890722bd5aab.c85148a9403e6ab94c72458cb0bc361bf(28);
		}
	}
}

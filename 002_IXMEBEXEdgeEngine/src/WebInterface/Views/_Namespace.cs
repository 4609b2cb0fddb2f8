/*
 * Exposes this namespace's name as a string, read through typeof.
 */
namespace IXMEBEX.Edge.Engine.WebInterface.Views
{
	internal static class _Namespace
	{
		public static string Name => typeof(_Namespace).Namespace;
	}
}

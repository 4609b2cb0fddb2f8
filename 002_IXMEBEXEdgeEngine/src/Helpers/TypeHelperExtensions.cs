/*
 * Collects small reflection and type helpers: a printable-ASCII test for bytes and strings, a
 * display string for an assembly's version, typed enum value listing, and "Type.Method" names for
 * methods and delegates.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Text;
using IXMEBEX.Edge.Common;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class TypeHelperExtensions
    {
        public static bool IsAscii(this byte[] bytes)
        {
            // Accepts only bytes from 0x20 to 0x7F, so tab, CR and LF fail, and an empty array
            // returns true.
            return bytes.All(x => x >= 0x20 && x <= 0x7F);
        }

        public static bool IsAscii(this string value)
        {
            // Any non-ASCII character encodes to UTF-8 bytes of 0x80 or higher, so "café" fails.
            return Encoding.UTF8.GetBytes(value).IsAscii();
        }

        public static string FormattedAssemblyVersion(this Assembly assembly)
        {
            var assemblyName = assembly.GetName();
            var title = assembly.GetCustomAttribute<AssemblyTitleAttribute>()?.Title;

            // The assembly title is preferred over the assembly name when it is present and not
            // blank.
            if (!string.IsNullOrWhiteSpace(title))
            {
                return $"{title} {assemblyName.Version}";
            }

            return $"{assemblyName.Name} {assemblyName.Version}";
        }

        public static T[] GetEnumValues<T>()
            where T : Enum
        {
            return (T[]) Enum.GetValues(typeof(T));
        }

        public static string GetFullName(this MethodInfo methodInfo)
        {
            // If there is no declaring type, the result starts with a bare "." before the method
            // name.
            return methodInfo.DeclaringType?.FullName + "." + methodInfo.Name;
        }

        public static string GetFullName(this Delegate action)
        {
            return action.Method.GetFullName();
        }
    }
}

/*
 * The tray program's product name and version: the name is its menu label and the name of its single-instance mutex.
 */
using System.Reflection;

[assembly: AssemblyProduct("PRIVILIX IXMEBEX Service Monitor")]
[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]

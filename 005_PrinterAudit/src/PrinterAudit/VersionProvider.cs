/*
 * Reports the running assembly's version, keeping only the major, minor and build numbers.
 */
using System.Reflection;

namespace PrinterAudit
{
    public static class VersionProvider
    {
        public static System.Version CurrentVersion()
        {
            System.Version assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
            return new System.Version(assemblyVersion.Major, assemblyVersion.Minor, assemblyVersion.Build);
        }
    }
}

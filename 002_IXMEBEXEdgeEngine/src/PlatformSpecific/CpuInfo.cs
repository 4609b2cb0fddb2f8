using System.IO;
using System.Linq;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    /// <summary>The values of /proc/cpuinfo that the platforms read; null where the file is not there.</summary>
    public class CpuInfo
    {
        private static readonly string CpuInfoFile = Path.Combine(UnixHostPlatform.UnixRootDirectory, "proc", "cpuinfo");

        public static CpuInfo Instance { get; } = Load();

        public string Revision { get; private set; }

        private static CpuInfo Load()
        {
            if (!File.Exists(CpuInfoFile))
                return null;

            var revision = File.ReadAllLines(CpuInfoFile)
                .Select(line => line.Split(new[] { ':' }, 2))
                .LastOrDefault(pair => pair.Length == 2 && pair[0].Trim() == "Revision");
            return new CpuInfo { Revision = revision?[1].Trim() };
        }
    }
}

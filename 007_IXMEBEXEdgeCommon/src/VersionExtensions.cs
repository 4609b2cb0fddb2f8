using System;

namespace IXMEBEX.Edge.Common
{
    public static class VersionExtensions
    {
        public static BuildType GetBuildType(this Version version)
        {
            if (version == null)
            {
                return BuildType.NonRelease;
            }
            if (version.Revision == 0)
            {
                return BuildType.LocalDev;
            }
            if (version.Build == 999)
            {
                return BuildType.NonRelease;
            }
            if (version.Major >= 1)
            {
                return BuildType.Release;
            }

            return BuildType.NonRelease;
        }
    }
}

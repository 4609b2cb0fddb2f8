/*
 * Picks and constructs the host platform implementation, either the one requested or, for Auto, by
 * probing the running system. Both overloads end in the same switch, and every branch builds a new
 * instance that shares one static "HostPlatform" logger. Systemd, SysV and Upstart requests are
 * handed to LinuxHostPlatform.GetLinuxPlatform together with the requested type.
 */
namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    using System;

    using NLog;

    public static class HostPlatformFactory
    {
        private static Logger Logger { get; } = LogManager.GetLogger("HostPlatform");

        public enum HostPlatformType
        {
            Auto,
            Windows,
            Systemd,
            SysV,
            Upstart,
            RaspberryPi,

            // ReSharper disable once InconsistentNaming
            Mac,
        }

        public static IHostPlatform GetHostPlatform(HostPlatformType? value)
        {
            // A null value becomes Auto, so an unset choice falls through to detection.
            return GetHostPlatform(value ?? HostPlatformType.Auto);
        }

        public static IHostPlatform GetHostPlatform(HostPlatformType platform = HostPlatformType.Auto)
        {
            switch (platform)
            {
                case HostPlatformType.Auto:
                    // The macOS and Raspberry Pi probes run before the generic Unix test, which
                    // would otherwise also match those systems.
                    if (MacOsHostPlatform.IsMacOs)
                    {
                        return new MacOsHostPlatform(Logger);
                    }

                    if (RaspberryPiHostPlatform.IsRaspberryPi)
                    {
                        return new RaspberryPiHostPlatform(Logger);
                    }

                    if (Environment.OSVersion.Platform == PlatformID.Unix)
                    {
                        // Auto is passed through, leaving the choice of init system to the Linux
                        // factory.
                        return LinuxHostPlatform.GetLinuxPlatform(Logger, platform);
                    }

                    // Any platform that is not Unix and not detected above falls back to Windows.
                    return new WindowsHostPlatform(Logger);

                case HostPlatformType.Windows:
                    return new WindowsHostPlatform(Logger);

                case HostPlatformType.Systemd:
                case HostPlatformType.SysV:
                case HostPlatformType.Upstart:
                    return LinuxHostPlatform.GetLinuxPlatform(Logger, platform);

                case HostPlatformType.RaspberryPi:
                    return new RaspberryPiHostPlatform(Logger);

                case HostPlatformType.Mac:
                    return new MacOsHostPlatform(Logger);
            }

            // Reached only for values outside the enum, such as a cast integer.
            throw new NotImplementedException($"Host platform {platform} not implemented");
        }
    }
}

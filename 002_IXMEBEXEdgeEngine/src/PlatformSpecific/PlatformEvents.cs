using System;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public enum OsPlatformName
    {
        Unix,
        LinuxRaspberryPi,
        Windows,
        MacOs,
    }

    /// <summary>Marks a host platform class as the implementation of <see cref="Interface"/> on <see cref="Platform"/>.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class PlatformSpecificAttribute : Attribute
    {
        public PlatformSpecificAttribute(Type @interface, OsPlatformName platform)
        {
            Interface = @interface;
            Platform = platform;
        }

        public Type Interface { get; }
        public OsPlatformName Platform { get; }
    }

    /// <summary>Published when the OS ends the process.</summary>
    public class PlatformTerminating
    {
        public PlatformTerminationReasons Reason { get; set; }
    }

    /// <summary>Published when the OS suspends or resumes.</summary>
    public class PlatformPowerStateChanged
    {
        public PlatformPowerStates Mode { get; set; }
    }
}

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public enum PlatformTerminationReasons
    {
        Unknown = 0,
        Shutdown = 1,
        Logoff = 2,
        Reboot = 3,
        SIGTERM = 4,
        SIGINT = 5,
        SIGHUP = 6,
    }
}

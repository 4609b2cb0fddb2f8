namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
    public enum PlatformPowerStates
    {
        Suspend = 0,
        Resume = 1,
    }
}

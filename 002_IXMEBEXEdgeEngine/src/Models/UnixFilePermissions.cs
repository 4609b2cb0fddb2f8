namespace IXMEBEX.Edge.Engine.Models
{
    public enum UnixFilePermissions : uint
    {
        Executable770 = 504u,
        ReadWrite644 = 420u,
    }
}

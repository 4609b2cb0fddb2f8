namespace IXMEBEX.Edge.Engine.Models
{
    /// <summary>The hub's InstallHpSds request: the key to register this IXMEBEX with the HP JAM connector.</summary>
    public class HpJamcRegistrationRequest
    {
        public string RegistrationKey { get; set; }
    }

    /// <summary>The hub's UninstallHpSds request.</summary>
    public class HpJamcUninstallRequest
    {
    }
}

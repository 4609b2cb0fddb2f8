namespace IXMEBEX.Edge.Common.Models
{
    /// <summary>The HP JAM connector's state as its /api/state answers it.</summary>
    public class HpJamcState
    {
        public string State { get; set; }
        public bool Registered { get; set; }
        public string Version { get; set; }
    }
}

/*
 * Fixed type names as read-only properties; each getter returns the same literal string every
 * time.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public static class ManagedSoftwareTypes
    {
        public static string Onsite => "Onsite";
        public static string OnsiteJava => "Onsite Java";
        public static string PELRARIO => "PELRARIO";
        public static string ICE => "ICE";
        public static string HPJAM => "HP Jam";
    }
}

/*
 * The SNMP settings of one credential set: version, v1/v2c community or v3 user.
 */
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public enum SnmpVersion { V1, V2C, V3 }

    public enum UsmPrivMode { NoPriv, DES, AES }

    public interface ISnmpProperties
    {
        SnmpVersion Version { get; }
        string V1Community { get; }
        string Username { get; }
        string ContextName { get; }
        string AuthMode { get; }
        string AuthPassword { get; }
        UsmPrivMode PrivMode { get; }
        string PrivPassword { get; }
    }

    public class SnmpProperties : ISnmpProperties, IEquatable<SnmpProperties>
    {
        public static SnmpProperties V1Public => new SnmpProperties { Version = SnmpVersion.V1, V1Community = "public" };

        public string Name { get; set; }
        public SnmpVersion Version { get; set; }
        public string V1Community { get; set; }
        public string Username { get; set; }
        public string ContextName { get; set; }
        public string AuthMode { get; set; }
        public string AuthPassword { get; set; }
        public UsmPrivMode PrivMode { get; set; }
        public string PrivPassword { get; set; }

        public bool Equals(SnmpProperties other) => other != null && ToString() == other.ToString() &&
            AuthPassword == other.AuthPassword && PrivPassword == other.PrivPassword && V1Community == other.V1Community;
        public override bool Equals(object obj) => Equals(obj as SnmpProperties);
        public override int GetHashCode() => ToString().GetHashCode();

        public override string ToString() => Version == SnmpVersion.V3
            ? $"{Version}:{Username}:{ContextName}:{AuthMode}:{PrivMode}"
            : $"{Version}";
    }
}

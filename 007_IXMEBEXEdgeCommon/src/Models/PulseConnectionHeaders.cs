/*
 * The three constants hold HTTP header names and the three properties hold matching values, with
 * Version typed as System.Version.
 */
using System;

// ReSharper disable InconsistentNaming
namespace IXMEBEX.Edge.Common.Models
{
    public class PulseConnectionHeaders
    {
        public const string VersionHeader = "X-Engine-Version";
        public const string OSHeader = "X-Engine-OS";
        public const string EdgeIdHeader = "X-Engine-EdgeId";

        public Version Version { get; set; }
        public string OS { get; set; }
        public string EdgeId { get; set; }
    }
}

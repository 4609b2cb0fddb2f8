/*
 * Describes the machine hosting the agent: the agent's version strings and, in EnvironmentInfo,
 * its operating system, user, runtime, memory, bitness and hardware.
 */
namespace IXMEBEX.Edge.Common.Models
{
    public class IxmebexHostInfo
    {
        public string IXMEBEXBaseVersion { get; set; }
        public string IXMEBEXEngineVersion { get; set; }
        public EnvironmentInfo Environment { get; set; }

        /// <summary>
        /// Every field is a string, so values such as RAM arrive already formatted rather than as
        /// numbers.
        /// </summary>
        public class EnvironmentInfo
        {
            public string OS { get; set; }
            public string Hostname { get; set; }
            public string Domain { get; set; }
            public string User { get; set; }
            public string DotNetVersion { get; set; }
            public string RAM { get; set; }
            public string ProcessBitness { get; set; }
            public string SystemBitness { get; set; }
            public string Hardware { get; set; }
            public string CPU { get; set; }
        }
    }
}

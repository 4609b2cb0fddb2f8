namespace IXMEBEX.Edge.Common.ModelDefinitions
{
    public enum MatchInstructionOperation
    {
        /// <summary>
        /// Collector specific.
        /// </summary>
        Regex = 1,

        /// <summary>
        /// Collector specific.
        /// </summary>
        Equals,

        /// <summary>
        /// Collector specific.
        /// </summary>
        NotEmpty,

        /// <summary>
        /// Collector specific.
        /// </summary>
        StartsWith,

        /// <summary>
        /// Collector specific.
        /// </summary>
        EndsWith,

        /// <summary>
        /// Collector specific.
        /// </summary>
        TreeContainsRegex,

        /// <summary>
        /// Collector specific.
        /// </summary>
        NotExist,

        /// <summary>
        /// Collector specific.
        /// </summary>
        Timeout,
    }
}

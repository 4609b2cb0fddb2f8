namespace IXMEBEX.Edge.Common.Models
{
    public enum MdfStatus
    {
        /// <summary>
        /// The status of this model definition isn't known.
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// This model definition is a work in progress.
        /// </summary>
        WIP,

        /// <summary>
        /// This model definition has met the minimum requirements.
        /// </summary>
        Minimum,

        /// <summary>
        /// This model definition is complete. No gaps or missing data.
        /// </summary>
        Complete,
    }
}

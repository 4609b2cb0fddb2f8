namespace IXMEBEX.Fallback.PELRARIO.Common
{
    /// <summary>
    /// The kind of a collected value as it is reported: an error list, a number, or a text value.
    /// </summary>
    public enum PFDataValueType
    {
        Errors,
        Record,
        Value
    }
}

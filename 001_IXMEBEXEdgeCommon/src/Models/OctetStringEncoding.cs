namespace IXMEBEX.Edge.Common.Models
{
    /// <summary>
    /// OCTET STRING Encoding options, used to determine encoding to apply when collecting
    /// OCTET STRING data
    /// </summary>
    public enum OctetStringEncoding
    {
        /// <summary>
        /// Removes non-ascii characters after SNMP parsers are finished
        /// </summary>
        Ascii,

        /// <summary>
        /// Returns the string decimal characters in the OctetStrings
        /// </summary>
        Decimal,

        /// <summary>
        /// If the localized encoding is not set, use the default encoding stored in
        /// the resource file
        /// </summary>
        Localized,

        /// <summary>
        /// If setting auto indicator, this float must be 4 bytes/32bits long and return only up to
        /// two significant digits
        /// </summary>
        SinglePrecision,

        /// <summary>
        /// Same as localized but overrides string data. 
        /// Should be used if known to send OctetString in this encoding.
        /// </summary>
        Utf8,

        /// <summary>
        /// Displays HEX Bytes as a '.' (or other character) delimited list of Hex bytes. E.G: ".AD.6E.A2.7A.8E.D8.34"
        /// Useful to read custom MAC addresses, obscure string encodings, etc.
        /// </summary>
        Hex,

        /// <summary>
        /// Same as ascii but non-ascii characters are escaped using their printf('%hhc') signature form instead.
        /// </summary>
        AsciiEscaped
    }
}

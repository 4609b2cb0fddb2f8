using System.Collections.Generic;
using System.Resources;

namespace PrinterAudit
{
    // Constant tables the collector reads. Their values are among the engine's hidden data: reading any of them throws
    // MissingManifestResourceException, as a read of a missing resource does.
    internal static class FallbackConstants
    {
        internal static readonly string NETWORK, OCTET, COMMA;

        static FallbackConstants() => throw new MissingManifestResourceException(typeof(FallbackConstants).FullName);
    }

    internal static class ErrorCodes
    {
        internal static readonly int AUDIT_SNMP_ERROR, AUDIT_SNMP_MALFORMED_ERROR, AUDIT_RESPONSE_INVALID_VENDOR_DRIVERNAME,
            AUDIT_RESPONSE_INVALID_NO_MODEL, SCAN_RESPONSE_V2C_INVALID_MODEL_NAME, SCAN_RESPONSE_G5_INVALID_MODEL_NAME,
            AUDIT_RESPONSE_G5_INVALID_MODEL_NAME;

        static ErrorCodes() => throw new MissingManifestResourceException(typeof(ErrorCodes).FullName);
    }

    internal static class OIDValues
    {
        internal static readonly string OIDValuesIndicator;

        static OIDValues() => throw new MissingManifestResourceException(typeof(OIDValues).FullName);
    }

    internal static class SNMPEndPoints
    {
        internal static readonly Dictionary<string, string> AvailableEndPoints;

        static SNMPEndPoints() => throw new MissingManifestResourceException(typeof(SNMPEndPoints).FullName);
    }
}

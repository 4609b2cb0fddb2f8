/*
 * Lists the outcome states held by PFDataValue and its subclasses. Unknown comes first, so it is
 * the default value that parameterless constructors leave in place.
 */
using System;

namespace IXMEBEX.Fallback.PELRARIO.Common
{
    public class PFValueState
    {
        public enum Enum
        {
            /// <summary>
            /// The members take implicit numbers in order, so adding or moving one changes the
            /// number of every later member wherever those numbers are stored.
            /// </summary>
            Unknown,
            Complete,
            OtherError,
            Timeout,
            Incomplete,
            NotExist,
            Masked,
            None,
            Success,
            Failed,
            Voiding,
            Ignore,
            NoError,
            EndOfMib,
            ErrorStatus,
            SocketError,
            Valid,
            Invalid,
            OK,
            NOT_OK,
            VALID_VALUE,
            Error,
            SNMP_ERROR,
            SUBTREEERROR,
            NotConfigured,
            NOT_ACCESSIBLE,
            // the states of a legacy SNMP read or write
            ReadSuccess,
            ReadFailNetwork,
            ReadFailAuthorization,
            ReadFailOidDoesNotExist,
            WriteFailAuthorization,
            WriteFailOidDoesNotExist,
            WriteFailOidIsReadOnlyType,
            WriteFailValueViolation
        }
    }
}

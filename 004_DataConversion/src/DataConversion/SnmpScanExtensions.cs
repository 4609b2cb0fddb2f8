/*
 * Converts SNMP library results into the scanner's types. ToMibResult turns one SnmpResult into a
 * MibResult with a value, an optional data type and a PFValueState. ToScannedData flattens a
 * dictionary of PFDataValue objects into a list of ScannedData records tagged Errors, Record or
 * Value. The two methods share no state and can be called independently.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Fallback.PELRARIO.Common;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using IXMEBEX.Fallback.PELRARIO.Common.Vendors;
using System;
using System.Collections.Generic;
using Lextm.SharpSnmpLib;
using PFValueState = IXMEBEX.Fallback.PELRARIO.Common.PFValueState;

namespace DataConversion
{
    public static class SnmpScanExtensions
    {
        /// <summary>
        /// Convert to <c>MibResult</c> <para/>
        /// DataType not available from snmp result
        /// </summary>
        /// <remarks>
        /// update for localization support
        /// </remarks>
        /// <param name="result"></param>
        /// <param name="localization"></param>
        /// <param name="logger"></param>
        /// <param name="useResponseOid"></param>
        /// <returns></returns>
        public static MibResult ToMibResult(this SnmpResult result, LocalizationValue localization, AppendedLogger logger, Boolean useResponseOid)
        {
            // A null result throws rather than returning a MibResult.
            if (result == null)
            {
                throw new Exception($"{nameof(SnmpScanExtensions)} : {nameof(ToMibResult)} : SNMP result was null.");
            }

            String requestedOid = result.RequestedOid?.ToString(), useOid;

            // The MibResult is keyed by the requested OID unless useResponseOid is set; in that
            // case it uses the OID the agent answered with, and falls back to the requested one
            // when the response carries none.
            if (useResponseOid == false)
            {
                useOid = requestedOid;
            }
            else
            {
                useOid = result.ResponseOid?.ToString() ?? requestedOid;
            }

            var mib = new MibResult(useOid);
            // A timeout is reported as Failed with an empty value and returns before the switch
            // and the trace log; other error results still go through the switch by their
            // ResultType.
            if ((result as SnmpErrorResult)?.Exception is SnmpTimeoutException)
            {
                mib.ReturnedValue = string.Empty;
                mib.ValueState = PFValueState.Enum.Failed;
                return mib;
            }

            OctetStringData octetStringData;

            switch (result.ResultType)
            {
                case SnmpType.ObjectIdentifier:
                    // Surrounding double quotes are trimmed from OID values, and no DataType is
                    // recorded for this type.
                    mib.ReturnedValue = result.Result.ToString().Trim('"');
                    mib.ValueState = PFValueState.Enum.Success;
                    break;

                case SnmpType.OctetString:
                    mib.DataType = result.ResultType.ToString();
                    mib.ValueState = PFValueState.Enum.Success;
                    // When the octet string parses, the raw bytes are kept as HexValue. They are
                    // decoded with the encoding the localization gives for the requested OID,
                    // quotes trimmed, even when the response OID keys the result. UTF-8 is used
                    // when localization is null or gives no encoding.
                    if (OctetStringData.TryParse(result.Result, out octetStringData))
                    {
                        mib.HexValue = octetStringData;
                        mib.ReturnedValue = octetStringData.ToString(localization?.Encoding(requestedOid.Trim('"')) ?? System.Text.Encoding.UTF8);
                    }
                    // Runs whether or not the parse succeeded.
                    mib.ReturnedValue = mib.ReturnedValue.StripInvalidCharacters();
                    break;

                //types we actually want to void on
                case SnmpType.EndMarker:
                // These absence markers yield Voiding with an empty value, which IsValueMissing in
                // SnmpMibCollection treats as missing.
                case SnmpType.Null:
                case SnmpType.NoSuchObject:
                case SnmpType.NoSuchInstance:
                case SnmpType.EndOfMibView:
                    mib.ReturnedValue = string.Empty;
                    mib.ValueState = PFValueState.Enum.Voiding;
                    break;

                //misc types
                default:
                    // Any other type keeps its type name and raw string but is marked Ignore, not
                    // Success.
                    mib.DataType = result.ResultType.ToString();
                    mib.ReturnedValue = result.Result.ToString();
                    mib.ValueState = PFValueState.Enum.Ignore;
                    break;
            }
            // The check skips building the trace string when trace output is off.
            if (logger.IsTraceEnabled)
            {
                logger.Trace("ToMibResult: ioid: [" + (useResponseOid ? "response" : "request") + "]: [" + requestedOid + "], returnedValue: [" + mib.ReturnedValue);
            }

            return mib;
        }

        /// <summary>
        /// DataType available from PF value type
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        public static IEnumerable<ScannedData> ToScannedData(this System.Collections.Generic.Dictionary<String, PFDataValue> values)
        {
            // The list is built eagerly, and a null dictionary gives an empty list rather than
            // null.
            var scannedData = new System.Collections.Generic.List<ScannedData>();

            if (values == null)
            {
                return scannedData;
            }

            foreach (var value in values)
            {
                // The first matching case wins: error values become Errors, numeric values become
                // Record, and everything else becomes Value carrying its value field.
                switch (value.Value)
                {
                    case PFDataValueErrors error:
                        scannedData.Add(
                            new ScannedData()
                            {
                                Id = value.Key ?? "",
                                DataType = PFDataValueType.Errors.ToString(),
                                Data = error.value
                            }
                            );
                        break;
                    case NumericDataValue numeric:
                        // A numeric value with no number is still emitted, as a Record with null
                        // Data, so its key is kept.
                        if (numeric.NumericValue.HasValue)
                        {
                            scannedData.Add(
                                new ScannedData()
                                {
                                    Id = value.Key ?? "",
                                    DataType = PFDataValueType.Record.ToString(),
                                    Data = numeric.NumericValue.Value
                                }
                                );
                        }
                        else
                        {
                            scannedData.Add(
                                 new ScannedData()
                                 {
                                     Id = value.Key ?? "",
                                     DataType = PFDataValueType.Record.ToString(),
                                     Data = null
                                 }
                                );
                        }
                        break;
                    default:
                        scannedData.Add(
                             new ScannedData()
                             {
                                 Id = value.Key ?? "",
                                 DataType = PFDataValueType.Value.ToString(),
                                 Data = value.Value.value
                             }
                            );
                        break;
                }
            }

            return scannedData;
        }
    }
}

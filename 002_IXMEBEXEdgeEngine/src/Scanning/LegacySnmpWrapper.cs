/*
 * Adapts the engine's queued SNMP layer to the ILegacySnmp interface that the fallback scan code
 * calls. Get, GetNext and GetBulk hand parsed OIDs to the base class's Pulse methods. The base
 * class runs each raw SnmpResult through MapToMibResult, which sets a MibResult's value, data type
 * and ValueState. GetMIBValue turns those states into a string result plus a ref OID for
 * step-by-step walks. SNMP_GetAllTreeValuesStartingAt turns a whole subtree walk into an
 * OID-to-value dictionary.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Fallback.PELRARIO.Common;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common.Models;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using IXMEBEX.Fallback.PELRARIO.Common.Vendors;
using Lextm.SharpSnmpLib;
using NLog;
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public class LegacySnmpWrapper : EmbeddedEngineSnmp<MibResult>, ILegacySnmp
    {
        public LegacySnmpWrapper(IAsyncSnmp snmp, SnmpDevice device) : base(snmp, device, CollectionEngineType.LegacySnmpWrapper)
        { }

        /// <summary>
        /// Performs a single GET through the base class; the string is parsed into an
        /// ObjectIdentifier first, so a malformed OID throws here.
        /// </summary>
        public virtual MibResult Get(string rootOid, string communityString = "public", bool includeEmptyAndNull = false)
        {
            return PulseSnmpGet(new ObjectIdentifier(rootOid));
        }

        /// <summary>
        /// Despite the name, this performs a walk of the subtree under rootOid through
        /// PulseSnmpWalk and copies every result into a new MibResults list.
        /// </summary>
        public virtual MibResults GetBulk(string rootOid, string communityString = "public", bool includeEmptyAndNull = false)
        {
            MibResults response = new MibResults();
            var results = PulseSnmpWalk(new ObjectIdentifier(rootOid));
            response.AddRange(results);
            return response;
        }

        /// <summary>
        /// Overload for callers that do not need the value state; the state is written to a local
        /// and discarded.
        /// </summary>
        public string GetMIBValue(string sIp, ref string sOid, string sargCommunityString = "public", int nWaittime = 50, bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false)
        {
            var valueState = new PFValueState.Enum();
            return GetMIBValue(sIp, ref sOid, ref valueState, sargCommunityString, nWaittime, returnRawHex, returnNothing, getNext, packetError);
        }

        /// <summary>
        /// Reports failure and the end of a walk through its outputs. Timeout, error-status and
        /// socket-error results return null. An end-of-MIB result returns an empty string and sets
        /// valueState. In both cases sOid is cleared. valueState is written only in the end-of-MIB
        /// case.
        /// </summary>
        public string GetMIBValue(string sIp, ref string sOid, ref PFValueState.Enum valueState, string sargCommunityString = "public", int nWaittime = 50, bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false)
        {
            var returnValue = string.Empty;

            try
            {
                MibResult result;

                if (getNext)
                    result = GetNext(sOid, sargCommunityString, includeEmptyAndNull: returnNothing);
                else
                    result = Get(sOid, sargCommunityString, includeEmptyAndNull: returnNothing);

                switch (result.ValueState)
                {
                    case PFValueState.Enum.Timeout:
                    case PFValueState.Enum.ErrorStatus:
                    case PFValueState.Enum.SocketError:
                        // Clearing sOid tells a walking caller there is no next OID to request.
                        sOid = "";
                        return null;

                    case PFValueState.Enum.EndOfMib:
                        {
                            sOid = "";
                            valueState = result.ValueState;
                            break;
                        }

                    default:
                        {
                            // Raw hex is used only for octet strings with bytes present. For
                            // example, the bytes 0x0A and 0xFF become "0AFF". MapToMibResult
                            // stores the type name "OctetString", which upper-cases to the value
                            // compared here.
                            returnValue = result.DataType?.ToUpper() == "OCTETSTRING" && returnRawHex && result.HexValue != null
                                ? BitConverter.ToString(result.HexValue).Replace("-", "")
                                : result.ReturnedValue;

                            // This is meant for SNMP Walking
                            if (getNext)
                            {
                                var OutOid = result.OidString;
                                // If GET-NEXT answers with the same OID that was requested, the
                                // walk made no progress, so it is ended with an empty value and
                                // OID.
                                if (OutOid.Equals(sOid))
                                {
                                    sOid = "";
                                    returnValue = "";
                                }
                                else
                                {
                                    // The walk line has the form tab, OID, tab, type, tab, value.
                                    // Setting sOid to the returned OID lets the next call continue
                                    // from there.
                                    returnValue = "\t" + OutOid + "\t" + result.DataType + "\t" + returnValue;
                                    sOid = OutOid;
                                }
                            }
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed, so the caller gets whatever returnValue
                // held at that point, usually the empty string.
                _log.Error("Error retrieving MIB Tree: {0}", ex.Message);
                _log.Trace(() => ex.StackTrace);
            }

            return returnValue;
        }

        public virtual MibResult GetNext(string rootOid, string communityString = "public", bool includeEmptyAndNull = false)
        {
            return PulseSnmpGetNext(new ObjectIdentifier(rootOid));
        }

        public Dictionary<string, string> SNMP_GetAllTreeValues(string IP, ref string rootOidString, string community = "public", int waitTime = 50, bool includeEmptyAndNull = false, bool returnRawHex = false)
        {
            // Walks the whole tree under rootOidString; rootOidString is passed on unchanged.
            return SNMP_GetAllTreeValuesStartingAt(IP, rootOidString, "", community, waitTime, includeEmptyAndNull, returnRawHex);
        }

        public Dictionary<string, string> SNMP_GetAllTreeValuesStartingAt(string ip, string rootOidString, string startOidString, string community, int waitTime, bool includeEmptyAndNull = false, bool returnRawHex = false)
        {
            Dictionary<string, string> returnValue = new Dictionary<string, string>();
            try
            {
                // One walk fetches the entire subtree before any filtering.
                MibResults nextResults = GetBulk(rootOidString, community, includeEmptyAndNull);

                foreach (var result in nextResults)
                {
                    // A result counts as empty only when both its text and its raw bytes are
                    // empty. Such results are dropped unless includeEmptyAndNull is set.
                    if (!includeEmptyAndNull && string.IsNullOrEmpty(result.ReturnedValue) && (result.HexValue == null || result.HexValue.Length == 0))
                        continue;

                    if (returnRawHex && result.HexValue != null)
                    {
                        // Raw hex applies to any result with bytes present, not only octet
                        // strings.
                        returnValue.Add(result.OidString, result.HexValueAsString);
                    }
                    else
                    {
                        // Dictionary.Add throws on a repeated OID; the catch below then returns
                        // the entries added so far.
                        returnValue.Add(result.OidString, result.ReturnedValue);
                    }
                }
            }
            catch (Exception ex)
            {
                _log.Error("Error retrieving MIB Tree: {0}", ex.Message);
                _log.Trace(() => ex.StackTrace);
            }

            return returnValue;
        }

        /// <summary>
        /// MapToMibResult uses this to choose a text encoding per OID; when it is null, octet
        /// strings are decoded as UTF-8.
        /// </summary>
        public IXMEBEX.Fallback.PELRARIO.Common.Vendors.LocalizationValue GeneralCurrentLocalization { get; set; }

        public int Retries { get; set; }

        /// <summary>
        /// Called by the base class for each raw result. getNext selects which OID labels the
        /// result.
        /// </summary>
        protected override MibResult MapToMibResult(SnmpResult result, Encoding localEncoding, bool getNext = false)
        {
            if (result == null)
                throw new Exception("Empty SnmpResult");

            var outOid = result.RequestedOid?.ToString();
            // For GET-NEXT the result is labelled with the OID the agent answered with, falling
            // back to the requested OID when none is present. A GET keeps the requested OID.
            var responseOid = getNext ? result.ResponseOid?.ToString() ?? outOid : outOid;

            MibResult value = new MibResult(responseOid);

            // A timeout is reported before the result type is examined, with an empty value and no
            // data type.
            if (result is SnmpErrorResult && ((SnmpErrorResult)result).Exception is SnmpTimeoutException)
            {
                value.ReturnedValue = string.Empty;
                value.ValueState = PFValueState.Enum.Timeout;
                return value;
            }

            switch (result.ResultType)
            {
                // Every no-value marker type is reported as end of MIB with an empty value.
                // GetMIBValue uses this state to stop a walk.
                case SnmpType.EndMarker:
                case SnmpType.Null:
                case SnmpType.EndOfMibView: // OID not increasing (possibly you used GET instead of GET NEXT or reached the end of the mib including +/-2 branches)
                case SnmpType.NoSuchInstance: // Unknown value by your agent (maybe you requested a wrong OID?)
                case SnmpType.NoSuchObject: // Unknown OID by your agent (maybe you requested a wrong OID?)
                    value.ReturnedValue = string.Empty;
                    value.ValueState = PFValueState.Enum.EndOfMib;
                    break;

                case SnmpType.ObjectIdentifier:
                    value.ReturnedValue = result.Result.ToString().Trim('.');
                    value.ValueState = PFValueState.Enum.NoError;
                    break;

                case SnmpType.OctetString:
                    value.DataType = result.ResultType.ToString();
                    value.ValueState = PFValueState.Enum.NoError;
                    if (OctetStringData.TryParse(result.Result, out OctetStringData o))
                    {
                        value.HexValue = (byte[])o;
                        // The encoding is looked up by the requested OID without its outer dots.
                        value.ReturnedValue = o.ToString(this.GeneralCurrentLocalization?.Encoding(outOid.Trim('.')) ?? Encoding.UTF8);
                    }
                    // Runs on every octet string result, whether or not the bytes could be parsed.
                    value.ReturnedValue = value.ReturnedValue.StripInvalidCharacters();
                    break;

                default:
                    // Other types store the SnmpType name, for example "Integer32", with the
                    // value's own string form.
                    value.DataType = result.ResultType.ToString();;
                    value.ReturnedValue = result.Result.ToString();
                    value.ValueState = PFValueState.Enum.NoError;
                    break;
            }

            string requestType = getNext ? "GETNEXT" : "GET";
            // Checking the trace level first avoids building the message string when tracing is
            // off.
            if (_log.IsTraceEnabled)
            {
                _log.Trace("Legacy SNMP processed result for Request[" + requestType + ":" + outOid + "] => " + value.ReturnedValue);
            }

            return value;
        }
    }
}

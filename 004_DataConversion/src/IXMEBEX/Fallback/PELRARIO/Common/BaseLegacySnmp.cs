using IXMEBEX.Fallback.PELRARIO.Common.Models;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using IXMEBEX.Fallback.PELRARIO.Common.Vendors;
using IXMEBEX.Edge.Common.Helpers;
using System;
using System.Collections.Generic;

namespace IXMEBEX.Fallback.PELRARIO.Common
{
    public partial class BaseLegacySnmp : ILegacySnmp
    {
        #region Declarations

        readonly AppendedLogger _log = AppendedLogger.GetLogger(typeof(BaseLegacySnmp).Name);

        #endregion

        #region Constructors

        public BaseLegacySnmp()
        {
            // using default constructor
        }

        #endregion

        #region Events

        #endregion

        #region Publics
        public int Retries { get; set; }
        public LocalizationValue GeneralCurrentLocalization { get; set; }

        public string GetMIBValue(string sIp, ref string sOid, string sargCommunityString = "public", int nWaittime = 50, bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false)
        {
            PFValueState.Enum valueState = PFValueState.Enum.ReadSuccess;

            return GetMIBValue(sIp, ref sOid, ref valueState, sargCommunityString, nWaittime, returnRawHex, returnNothing, getNext, packetError);
        }

        /// <summary>
        /// Simplified legacy Get use to return the value and valueState of the mib
        /// </summary>
        /// <param name="sIp">The IP.</param>
        /// <param name="sOid">Identifier of the s object.</param>
        /// <param name="valueState"></param>
        /// <param name="sargCommunityString">The community string.</param>
        /// <param name="nWaittime">The timeout in ms.</param>
        /// <param name="returnRawHex">if set to <c>true</c> [return raw hexadecimal] and skip value AS converter.</param>
        /// <param name="returnNothing"></param>
        /// <param name="getNext">getnext</param>
        /// <param name="packetError">retry if failed status (may no longer be needed)</param>
        /// <returns></returns>
        public string GetMIBValue(string sIp, ref string sOid, ref PFValueState.Enum valueState, string sargCommunityString = "public", int nWaittime = 50, bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false)
        {
            string sval = string.Empty;


            try
            {
                MibResult mibResult;

                if (getNext)
                    mibResult = GetNext(sOid, sargCommunityString, returnNothing);
                else
                    mibResult = Get(sOid, sargCommunityString, returnNothing);

                switch (mibResult.ValueState)
                {
                    // get OIbnot implemented
                    case PFValueState.Enum.ReadFailOidDoesNotExist:
                    // Set mib does not exist
                    case PFValueState.Enum.ReadFailAuthorization:
                    // Set Authorization
                    case PFValueState.Enum.WriteFailOidDoesNotExist:
                    case PFValueState.Enum.WriteFailOidIsReadOnlyType:
                    case PFValueState.Enum.WriteFailValueViolation:
                    case PFValueState.Enum.WriteFailAuthorization:
                    case PFValueState.Enum.ReadFailNetwork:
                        // unable to read SNMP
                        sOid = "";
                        return null;

                    case PFValueState.Enum.ReadSuccess:
                        valueState = mibResult.ValueState;
                        goto default;

                    default: // normal processing with ability for the returned OID to be validated
                        sval = ((mibResult.DataType?.ToUpper() == "HEXSTRING" && returnRawHex) && mibResult.HexValue != null) ? BitConverter.ToString(mibResult.HexValue).Replace("-", "") : mibResult.ReturnedValue;

                        if (getNext)
                        {
                            // having this out is going to mess up the traversal because it stops on the same level
                            string oidString = mibResult.OidString;
                            if (oidString.Equals(sOid))
                            {
                                sOid = ""; // reset to exit the do while loop
                                sval = "";
                            }
                            else
                            {
                                sval = ":" + oidString + ":" + mibResult.DataType + ":" + sval;
                                sOid = oidString;
                            }
                        }

                        break;
                }
            }
            catch (Exception ex)
            {
                _log.Error(ex.Message);
                _log.Trace(() => ex.StackTrace);
            }

            return sval;
        }

        /// <summary>
        /// Gets all tree values in Dictionary KeyvalPair   [KEY=Oid,VALUE=OidValue]
        /// </summary>
        /// <param name="IP">The deviceip</param>
        /// <param name="rootOidString">The root object identifier string.</param>
        /// <param name="community">The community (sargCommunityString).</param>
        /// <param name="waitTime">Amount of time in ms to wait for a response</param>
        /// <param name="includeEmptyAndNull">if set to <c>true</c> include empty and null result for the mib[KEY=]</param>
        /// <param name="returnRawHex">if set to <c>true</c> [return raw hexadecimal]( to skip the value parser).</param>
        /// <returns></returns>
        public Dictionary<string, string> SNMP_GetAllTreeValues(string IP, ref string rootOidString, string community = "public", int waitTime = 50, bool includeEmptyAndNull = false, bool returnRawHex = false)
        {
            return this.SNMP_GetAllTreeValuesStartingAt(IP, rootOidString, "", community, waitTime, includeEmptyAndNull, returnRawHex);
        }

        public Dictionary<string, string> SNMP_GetAllTreeValuesStartingAt(string ip, string rootOidString, string startOidString, string community, int waitTime, bool includeEmptyAndNull = false, bool returnRawHex = false)
        {
            var mibs = new Dictionary<string, string>();
            try
            {
                MibResults result = this.GetBulk(rootOidString, community, includeEmptyAndNull);

                // constuct result dictionary
                foreach (var mibResult in result)
                {
                    if (!includeEmptyAndNull && (string.IsNullOrEmpty(mibResult.ReturnedValue) && (mibResult.HexValue == null || mibResult.HexValue.Length == 0)))
                        continue; // value has nothing

                    // if its raw hex we are sending in as the string and expecting it back raw in the hex string
                    if (returnRawHex && mibResult.HexValue != null)
                        mibs.Add(mibResult.OidString, mibResult.HexValueAsString);
                    else
                        mibs.Add(mibResult.OidString, mibResult.ReturnedValue);
                }
            }
            catch (Exception ex)
            {
                _log.Error(ex.Message);
                _log.Trace(() => ex.StackTrace);
            }

            return mibs;
        }
        #endregion
    }

    // The SNMP operations each legacy SNMP client supplies.
    public abstract partial class BaseLegacySnmp
    {
        public abstract MibResult Get(string rootOid, string communityString = "public", bool includeEmptyAndNull = false);
        public abstract MibResults GetBulk(string rootOid, string communityString = "public", bool includeEmptyAndNull = false);
        public abstract MibResult GetNext(string oid, string communityString = "public", bool includeEmptyAndNull = false);
        public abstract void Dispose();
    }
}

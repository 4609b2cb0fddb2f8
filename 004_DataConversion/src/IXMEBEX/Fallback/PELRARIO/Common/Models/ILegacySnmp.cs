using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using IXMEBEX.Fallback.PELRARIO.Common.Vendors;
using System;
using System.Collections.Generic;

namespace IXMEBEX.Fallback.PELRARIO.Common.Models
{
    public interface ILegacySnmp : IDisposable
    {
        #region Config
        int Retries { get; set; }

        LocalizationValue GeneralCurrentLocalization { get; set; }
        #endregion
        /// <summary>
        /// Gets the specified object identifier and if nothing returned will return an empty mibResult (not null)
        /// </summary>
        /// <param name="rootOid">The object identifier.</param>
        /// <param name="communityString">The community.</param>
        /// <param name="includeEmptyAndNull">set as true to include empty and null valued results</param>
        /// <returns></returns>
        MibResult Get(string rootOid, string communityString = "public", bool includeEmptyAndNull = false);

        /// <summary>
        /// Gets the bulk of object identifier result children as MibResults
        /// </summary>
        /// <param name="rootOid">The object identifier.</param>
        /// <param name="communityString">The community.</param>
        /// <param name="includeEmptyAndNull">if set to <c>true</c> [include empty and null].</param>
        /// <returns></returns>
        MibResults GetBulk(string rootOid, string communityString = "public", bool includeEmptyAndNull = false);

        /// <summary>
        /// Simplified legacy Get use to return the value of the mib
        /// </summary>
        /// <param name="sIp">The IP.</param>
        /// <param name="sOID">The s oid.</param>
        /// <param name="sargCommunityString">The community string.</param>
        /// <param name="nWaittime">The timeout in ms.</param>
        /// <param name="returnRawHex">if set to <c>true</c> [return raw hexadecimal] and skip value AS converter.</param>
        /// <param name="returnNothing"></param>
        /// <param name="getNext">getnext</param>
        /// <param name="packetError">retry if failed status (may no longer be needed)</param>
        /// <returns></returns>
        string GetMIBValue(string sIp, ref string sOID, string sargCommunityString = "public", int nWaittime = 50
            , bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false);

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
        string GetMIBValue(string sIp, ref string sOid, ref PFValueState.Enum valueState, string sargCommunityString = "public", int nWaittime = 50, bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false);

        /// <summary>
        /// Gets the specified object identifier and if nothing returned will return an empty mibResult (not null)
        /// </summary>
        /// <param name="oid">The object identifier.</param>
        /// <param name="communityString">The community.</param>
        /// <param name="includeEmptyAndNull">set as true to include empty and null valued results</param>
        /// <returns></returns>
        MibResult GetNext(string oid, string communityString = "public", bool includeEmptyAndNull = false);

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
        Dictionary<string, string> SNMP_GetAllTreeValues(string IP, ref string rootOidString, string community = "public", int waitTime = 50, bool includeEmptyAndNull = false, bool returnRawHex = false);
        Dictionary<string, string> SNMP_GetAllTreeValuesStartingAt(string ip, string rootOidString, string startOidString, string community, int waitTime, bool includeEmptyAndNull = false, bool returnRawHex = false);
    }
}

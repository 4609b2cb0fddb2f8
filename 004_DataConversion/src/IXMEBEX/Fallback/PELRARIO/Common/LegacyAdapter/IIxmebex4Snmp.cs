using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using IXMEBEX.Fallback.PELRARIO.Common.Vendors;
using System;
using System.Collections.Generic;

namespace IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter
{
    public interface IIxmebex4Snmp : IDisposable
    {
        /// <summary>
        /// Returns a dictionary of key(dotted oid)/value pairs for every OID below the 
        /// queried rootOidString. In lieu of a valid rootOidString property, query with 
        /// a SNMP_Locator property (for example ".1.3.6.1.2.1.43.11.1.1.6" for supply 
        /// descriptions on a printer).
        /// </summary>
        /// <param name="IP">IP address of the device.</param>
        /// <param name="rootOidString">OID to be walked.</param>
        /// <param name="community">community string</param>
        /// <param name="waitTime">timeout</param>
        /// <returns>Dictionary of key/value pairs as described above.</returns>
        System.Collections.Generic.Dictionary<string, string> SNMP_GetAllTreeValues(string IP, ref string rootOidString, string community = "public", int waitTime = 50, bool includeEmptyAndNull = false, bool returnRawHex = false);
        /// <summary>
        /// Returns a dictionary of key(dotted oid)/value pairs for every OID below the 
        /// queried rootOidString. In lieu of a valid rootOidString property, query with 
        /// a SNMP_Locator property (for example ".1.3.6.1.2.1.43.11.1.1.6" for supply 
        /// descriptions on a printer).
        /// </summary>
        /// <param name="ip">IP address of the device.</param>
        /// <param name="rootOidString">OID to be walked.</param>
        /// <param name="startOidString">if empty query will start at the root OID. otherwise it will start at the OID specified here.</param>
        /// <param name="community">community string</param>
        /// <param name="waitTime">timeout</param>
        /// <returns>Dictionary of key/value pairs as described above.</returns>
        System.Collections.Generic.Dictionary<string, string> SNMP_GetAllTreeValuesStartingAt(string ip, string rootOidString, string startOidString, string community, int waitTime, bool includeEmptyAndNull = false, bool returnRawHex = false);
        /// <summary>
        /// Get a SNMP retrieval.
        /// </summary>
        /// <param name="sIp">IP address of device.</param>
        /// <param name="sOID">SNMP oid.</param>
        /// <param name="sargCommunityString">community string.</param>
        /// <param name="nWaittime">wait time.</param>
        /// <param name="returnRawHex">Controls return values by type</param>
        /// <param name="returnNothing">Don't return an error string if there is an error</param>
        /// <returns>retrieved result as string, if its hex code is not empty it take are of the hex code over the string retrieval</returns>
        string GetMIBValue(string sIp, ref string sOID, string sargCommunityString = "public", int nWaittime = 50, bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false);

        /// <summary>
        /// Get a SNMP retrieval.
        /// </summary>
        /// <param name="sIp">IP address of device.</param>
        /// <param name="sOid">SNMP oid.</param>
        /// <param name="valueState">the value state</param>
        /// <param name="sargCommunityString">community string.</param>
        /// <param name="nWaittime">wait time.</param>
        /// <param name="returnRawHex">Controls return values by type</param>
        /// <param name="returnNothing">Don't return an error string if there is an error</param>
        /// <param name="getNext">fetch the next entry in the mib rather than this entry</param>
        /// <param name="packetError">did a packet error occur when fetching this mib</param>
        /// <returns>the result of querying the MIB</returns>
        string GetMIBValue(string sIp, ref string sOid, ref PFValueState.Enum valueState, string sargCommunityString = "public", int nWaittime = 50, bool returnRawHex = false, bool returnNothing = false, bool getNext = false, bool packetError = false);

        /// <summary>
        /// Retrieve a single oid from the specified host using get.
        /// </summary>
        /// <param name="rootOid">the root of the sub-tree to retrieve</param>
        /// <param name="communityString">community string</param>
        /// <param name="includeEmptyAndNull">whether to include empty and null values</param>
        /// <returns>results of retrieval</returns>
        MibResult Get(string rootOid, string communityString = "public", bool includeEmptyAndNull = false);

        MibResult GetNext(string oid, string communityString = "public", bool includeEmptyAndNull = false);

        /// <summary>
        /// Retrieve an oid sub-tree from the specified host using walk or get bulk.
        /// </summary>
        /// <param name="rootOid">the root of the sub-tree to retrieve</param>
        /// <param name="communityString">the community string to use</param>
        /// <param name="includeEmptyAndNull">whether to include empty oids</param>
        /// <returns></returns>
        MibResults GetBulk(string rootOid, string communityString = "public", bool includeEmptyAndNull = false);

        /// <summary>
        /// Gets or sets the general current localization.
        /// </summary>
        /// <value>
        /// The general current localization.
        /// </value>
        LocalizationValue GeneralCurrentLocalization { get; set; }
    }
}

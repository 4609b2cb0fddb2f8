/*
 * Base for SNMP MIB tables: a subclass supplies entries through GetEntries, and Initialize
 * rebuilds the dictionary keyed by each entry's EntryOid.
 */
using System;
using System.Collections.Generic;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using PFValueState = IXMEBEX.Fallback.PELRARIO.Common.PFValueState;

namespace DataConversion
{
    internal abstract class SnmpMibCollection : SnmpDictionary<Slot, MibEntry>
    {
        public abstract IEnumerable<MibEntry> GetEntries();

        protected SnmpMibCollection(string ipAddress, bool isVerbose, IIxmebex4Snmp snmpClient, string community)
            : base(ipAddress, isVerbose, snmpClient, community)
        {
        }

        /// <summary>
        /// True only for a Voiding result with a blank value, which is what ToMibResult produces
        /// for voiding SNMP types.
        /// </summary>
        protected static bool IsValueMissing(MibResult mib)
        {
            if (mib.ValueState == PFValueState.Enum.Voiding)
            {
                return mib.ReturnedValue.IsNullOrWhiteSpace() == true;
            }

            return false;
        }

        public override void Initialize()
        {
            // Clearing first stops entries from an earlier call from surviving.
            Clear();

            foreach (var value in GetEntries())
            {
                this[value.EntryOid] = value;
            }
        }
    }
}

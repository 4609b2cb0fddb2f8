/*
 * Serializable byte-backed enum of groups, numbered from zero in declaration order.
 */
using System;

namespace IXMEBEX.Fallback.Onsite.Common.ScanData
{
	[Serializable]
	public enum AuditGroup : byte
	{
		Inputs,
		Outputs,
		Consumables,
		Alerts,
		Network,
		aliasUEDashboard,
		fieldCopies,
		// other names callers use
		BaseConsumable = Consumables,
		IndexedEntity = Consumables
	}
}

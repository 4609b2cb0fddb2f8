/*
 * Serializable enum of consumable kinds whose int values start at 1, so a zero value names no
 * member.
 */
using System;

namespace IXMEBEX.Fallback.Onsite.Common.ScanData
{
	[Serializable]
	public enum ConsumableTypes
	{
		/// <summary>
		/// Each later member counts up by one, so toner is 3 and covers ends at 34.
		/// </summary>
		other = 1,
		unknown,
		toner,
		wasteToner,
		ink,
		inkCartridge,
		inkRibbon,
		wasteInk,
		opc,
		developer,
		fuserOil,
		solidWax,
		ribbonWax,
		wasteWax,
		fuser,
		coronaWire,
		fuserOilWick,
		cleanerUnit,
		fuserCleaningPad,
		transferUnit,
		tonerCartridge,
		fuserOiler,
		water,
		wasteWater,
		glueWaterAdditive,
		wastePaper,
		bindingSupply,
		bandingSupply,
		stitchingWire,
		shrinkWrap,
		paperWrap,
		staples,
		inserts,
		covers,
		// other names callers use
		Unknown = unknown,
		Toner = toner,
		OpcUnit = opc
	}
}

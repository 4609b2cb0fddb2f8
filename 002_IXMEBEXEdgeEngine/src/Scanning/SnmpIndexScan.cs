/*
 * Scans an SNMP subtree below a base OID and collects each distinct value of the arc right after
 * it as an unsigned index result. After each response it builds the next OID by overwriting the
 * following arc with a ceiling larger than its current value. A nested factory creates the scan
 * from instructions of the form snmpindex;<dotted oid>.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;
using Lextm.SharpSnmpLib;

namespace IXMEBEX.Edge.Engine.Scanning
{
	public class SnmpIndexScan : SnmpTreeScan
	{
		public SnmpIndexScan(IAsyncSnmp snmpSocket, ObjectIdentifier baseOid, SnmpQueuePriority priority = SnmpQueuePriority.Scan)
			: base(snmpSocket, baseOid, priority)
		{
			ArcPosition = BaseOid.Length() + 1;
		}

		private static readonly uint[] MaxArcValueArray = {
			0x00007fff, // 32767         - Short.MaxValue 
			0x7fffffff, // 2147483647    - Integer.MaxValue 
			0xffffffff, // 4294967295
		};

		protected int ArcPosition { get; }

		protected override void AddResult(System.Collections.Generic.List<ScannedData> results, SnmpResult snmpResponse)
		{
			var indexValue = snmpResponse.ResponseOid.IndexId(ArcPosition);
			// Data is unboxed as uint, so every stored Data must be a uint; an index that is
			// already present is not added again.
			if (results.All(x => (uint)x.Data != indexValue))
			{
				AddResult(results, new ScannedData
				                   {
					                   Data = indexValue,
					                   DataType = SnmpType.Unsigned32.ToString(),
					                   Id = snmpResponse.ResponseOid.ToString()
				                   });
			}
		}

		protected override ObjectIdentifier GetNextOid(ObjectIdentifier responseOid)
		{
			return InsertMaxArcValue(responseOid, ArcPosition + 1);
		}

		/// <summary>
		/// The position is 1-based. For 1.3.6.1.5.20 at position 6, arc 20 becomes 32767, the
		/// smallest ceiling above 20. For the five-arc 1.3.6.1.5, the last value counts as 0 and
		/// 32767 is appended. An arc of 40000 gives 2147483647, and 4294967295 leaves no ceiling
		/// and throws.
		/// </summary>
		internal static ObjectIdentifier InsertMaxArcValue(ObjectIdentifier responseOid, int arcPosition)
		{
			var arr = responseOid.ToNumerical();
			var length = arr.Length;

			var lastArcValue = arcPosition <= length ? arr[arcPosition - 1] : 0;
			var eligibleMaxValues = MaxArcValueArray.Where(x => x > lastArcValue).ToArray();
			if (eligibleMaxValues.Length == 0)
			{
				throw new Exception("Unknown max arc value");
			}

			var maxArcValue = eligibleMaxValues.Min();

			if (arcPosition <= length)
			{
				arr[arcPosition - 1] = maxArcValue;
				return new ObjectIdentifier(arr);
			}

			var newOid = new ObjectIdentifier(arr);

			return newOid.Append(maxArcValue);
		}

		public class SnmpIndexScanFactory : IScanRunnerFactory
		{
			protected readonly IAsyncSnmp SnmpSocket;

			public SnmpIndexScanFactory(IAsyncSnmp snmpSocket)
			{
				SnmpSocket = snmpSocket;
			}

			/// <summary>
			/// Case-insensitive and unanchored, so the prefix may appear anywhere in the
			/// instruction; the OID needs at least two dotted numeric arcs.
			/// </summary>
			private static readonly Regex ParseRegex = new Regex(@"snmpindex;(?<baseoid>\d+(?:\.\d+)+)", RegexOptions.IgnoreCase);

			public virtual IScanRunner TryParse(string scanInstruction)
			{
				var m = ParseRegex.Match(scanInstruction);
				if (!m.Success)
					return null;

				return new SnmpIndexScan(SnmpSocket, new ObjectIdentifier(m.Groups["baseoid"].Value));
			}
		}
	}
}

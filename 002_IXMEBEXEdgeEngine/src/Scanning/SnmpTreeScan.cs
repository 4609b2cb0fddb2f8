using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Models;
using Lextm.SharpSnmpLib;

namespace IXMEBEX.Edge.Engine.Scanning
{
	public class SnmpTreeScan : SnmpBaseScan
	{
		public class SnmpTreeScanFactory : IScanRunnerFactory
		{
			protected readonly IAsyncSnmp SnmpSocket;

			public SnmpTreeScanFactory(IAsyncSnmp snmpSocket)
			{
				SnmpSocket = snmpSocket;
			}

			/// <summary>
			/// Needs at least two dot-separated numbers, so "snmptree;1" fails. The match is not
			/// anchored, so other text around it is accepted.
			/// </summary>
			private static readonly Regex ParseRegex = new Regex("snmptree;(?<baseoid>\\d+(?:\\.\\d+)+)", RegexOptions.IgnoreCase);

			public IScanRunner TryParse(string scanInstruction)
			{
				var r = ParseRegex.Match(scanInstruction);
				if (!r.Success)
				{
					return null;
				}
				return new SnmpTreeScan(SnmpSocket, new ObjectIdentifier(r.Groups["baseoid"].Value));
			}
		}

		public SnmpTreeScan(IAsyncSnmp snmpSocket, ObjectIdentifier baseOid, SnmpQueuePriority priority = SnmpQueuePriority.Scan) : base(snmpSocket, priority)
		{
			BaseOid = baseOid;
		}

		protected SnmpTreeScan(IAsyncSnmp snmpSocket, SnmpQueuePriority priority = SnmpQueuePriority.Scan) : base(snmpSocket, priority)
		{
		}

		public virtual ObjectIdentifier BaseOid { get; }
		public ObjectIdentifier Oid { get; set; }

		public Action<ScannedData> ResultCallback { get; set; }

		protected override async Task<IEnumerable<ScannedData>> Execute(SnmpDevice device, CancellationToken cancellationToken)
		{
			var results = new List<ScannedData>();
			await ExecuteTreeScan(device.SnmpEndpoint, BaseOid, snmpResponse => AddResult(results, snmpResponse), cancellationToken).ConfigureAwait(false);
			return results;
		}

		protected async Task ExecuteTreeScan(SnmpEndpoint snmpEndpoint, ObjectIdentifier treeBaseOid, Action<SnmpResult> resultCallback, CancellationToken cancellationToken)
		{
			var currentOid = treeBaseOid;
			while (!cancellationToken.IsCancellationRequested)
			{
				var res = await SnmpSocket.GetNext(snmpEndpoint, currentOid, Priority).Received;
				// Only a timeout escapes as an exception. Any other error result falls through to
				// the validity check and ends the walk quietly.
				if (res is SnmpErrorResult eres && eres.Exception is SnmpTimeoutException ex)
				{
					throw ex;
				}
				if (!IsValidGetNextResponse(treeBaseOid, currentOid, res))
				{
					break;
				}
				resultCallback(res);
				// The next request starts from the returned identifier, not the base. A subclass
				// can change that start point by overriding GetNextOid.
				currentOid = GetNextOid(res.ResponseOid);
			}
		}

		protected virtual void AddResult(List<ScannedData> results, SnmpResult snmpResponse)
		{
			AddResult(results, new ScannedData
			{
				Data = snmpResponse.Result,
				DataType = snmpResponse.ResultType.ToString(),
				Id = snmpResponse.ResponseOid.ToString()
			});
		}

		protected virtual void AddResult(List<ScannedData> results, ScannedData result)
		{
			results.Add(result);
			ResultCallback?.Invoke(result);
		}

		protected virtual ObjectIdentifier GetNextOid(ObjectIdentifier responseOid)
		{
			return responseOid;
		}

		public static bool IsValidGetNextResponse(ObjectIdentifier baseOid, ObjectIdentifier requestOid, SnmpResult response)
		{
			// Requiring the response to be greater than the request makes each step move forward,
			// so a device that repeats an identifier or goes back cannot keep the walk looping.
			return
				(response != null) &&
				(!(response is SnmpErrorResult)) &&
				(response.ResponseOid != null) &&
				(response.ResponseOid > requestOid) &&
				(baseOid.PrefixMatches(response.ResponseOid));
		}
	}
}

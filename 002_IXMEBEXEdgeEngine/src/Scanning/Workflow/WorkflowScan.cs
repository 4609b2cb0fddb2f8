/*
 * Scans a WorkflowDevice by asking that device's own API client for its info. Each returned
 * key/value pair becomes one json-typed ScannedData keyed by the pair's key.
 */
namespace IXMEBEX.Edge.Engine.Scanning.Workflow
{
	using IXMEBEX.Edge.Common.Models;
	using IXMEBEX.Edge.Common.Scanning;
	using IXMEBEX.Edge.Engine.Models;
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;
	using System.Threading.Tasks;

	public class WorkflowScan : IScanRunner
	{
		public WorkflowScan()
		{
		}

		public async Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellation)
		{
			// Every other device type is rejected with NotImplementedException.
			if (!(device is WorkflowDevice workflowDevice))
			{
				throw new NotImplementedException("Device type not valid for Workflow scan");
			}

			var data = await workflowDevice.Server.GetLocalDeviceInfoAsync(workflowDevice.WorkflowDeviceId).ConfigureAwait(false);

			// Select is lazy, so the items are built only when the caller enumerates the result.
			return data.Select(x => (new ScannedData
			{
				Id = x.Key,
				Data = x.Value,
				DataType = "json"
			}));
		}
	}
}

/*
 * Holds the device ids and system id that the getlist endpoint returns.
 */
namespace IXMEBEX.Edge.Engine.Scanning.Workflow
{
	using System.Collections.Generic;

	public class GetListResponse
	{
		public GetListResponse() { }

		public List<int> DMLocalDeviceIds { get; set; }

		public string SystemId { get; set; }
	}
}

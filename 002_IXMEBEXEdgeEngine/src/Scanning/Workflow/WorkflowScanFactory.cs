/*
 * Gives a WorkflowScan only for the exact, case-sensitive instruction "workflow"; any other
 * string, null included, returns null.
 */
namespace IXMEBEX.Edge.Engine.Scanning.Workflow
{
	using IXMEBEX.Edge.Common.Scanning;

	public class WorkflowScanFactory : IScanRunnerFactory
	{
		public WorkflowScanFactory()
		{
		}

		public IScanRunner TryParse(string scanInstruction)
		{
			if (scanInstruction != "workflow")
				return null; // Let the next factory create us.

			return new WorkflowScan();
		}
	}
}

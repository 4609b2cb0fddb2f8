/*
 * Records an action expected from a registry event, keeping its id, type, status and the UTC time
 * it was created. Two actions are equal when id, type and status all match; the creation time is
 * ignored.
 */
namespace IXMEBEX.Edge.Engine.RegistryActions
{
	using System;

	// Used to identify the next action that is expected registry event

	[Serializable]
	public class ExpectedAction : IEquatable<ExpectedAction>
	{
		public DateTime Queued { get; private set; } = DateTime.UtcNow;

		public ExpectedAction(int id, ExpectedActionType actionType,
								ExpectedActionStatus status = ExpectedActionStatus.Acknowledged)
		{
			ID = id;
			Status = status;
			Type = actionType;
		}

		public int ID { get; private set; }

		public ExpectedActionType Type { get; private set; }

		public ExpectedActionStatus Status { get; set; }

		public bool Equals(ExpectedAction other)
		{
			// A null argument fails this pattern, so the method returns false.
			if (other is ExpectedAction otherAction)
			{
				if (ID == otherAction.ID && Type == otherAction.Type)
				{
					return Status.Equals(otherAction.Status);
				}
			}

			return false;
		}

		public override string ToString()
		{
			// The output takes the form Type[ID].Status, so an action with ID 7 shows its type
			// name, then [7], then its status name.
			return string.Format("{0}[{1}].{2}", Type, ID, Status);
		}
	}
}

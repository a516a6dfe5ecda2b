/*
 * Named outcomes for an action, stored with fixed integer values.
 */
using System;

namespace SourceCode.ProcessFlow2005.Runtime
{
	[Serializable]
	public enum Actions
	{
		None = 0,
		Approved = 1,
		Declined = 2,
		Mixed = 3,
		Completed = 4
	}
}

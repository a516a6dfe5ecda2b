/*
 * Named states, stored with fixed integer values starting at zero.
 */
using System;

namespace SourceCode.ProcessFlow2005.Runtime
{
	[Serializable]
	public enum Statuses
	{
		Expired = 0,
		Finished = 1,
		Pending = 2,
		Current = 3,
		Forwarded = 4,
		Redirected = 5
	}
}

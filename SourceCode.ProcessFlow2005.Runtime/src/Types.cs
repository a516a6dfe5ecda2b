/*
 * Two kinds, Group and User, stored as the integers one and two.
 */
using System;

namespace SourceCode.ProcessFlow2005.Runtime
{
	[Serializable]
	public enum Types
	{
		Group = 1,
		User = 2
	}
}

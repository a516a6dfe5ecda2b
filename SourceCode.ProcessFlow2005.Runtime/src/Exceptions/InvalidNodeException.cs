using System;

namespace SourceCode.ProcessFlow2005.Runtime.Exceptions
{
	/// <summary>
	/// An XML node is missing, empty or holds an invalid value.
	/// </summary>
	public class InvalidNodeException : ProcessFlow2005Exception
	{
		public InvalidNodeException(string Message) : base(Message) {}
	}
}

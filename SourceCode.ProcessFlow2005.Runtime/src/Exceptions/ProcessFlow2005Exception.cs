using System;

namespace SourceCode.ProcessFlow2005.Runtime.Exceptions
{
	/// <summary>
	/// Base of the errors that the process flow runtime throws.
	/// </summary>
	public class ProcessFlow2005Exception : Exception
	{
		public ProcessFlow2005Exception(string Message) : base(Message) {}
	}
}

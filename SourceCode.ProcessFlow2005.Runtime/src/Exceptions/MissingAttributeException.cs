using System;

namespace SourceCode.ProcessFlow2005.Runtime.Exceptions
{
	/// <summary>
	/// A required XML node or attribute is missing.
	/// </summary>
	public class MissingAttributeException : ProcessFlow2005Exception
	{
		public MissingAttributeException(string Message) : base(Message) {}
	}
}

using System;

namespace SourceCode.ProcessFlow2005.Runtime.Exceptions
{
	/// <summary>
	/// A value given to a constructor or property is out of range.
	/// </summary>
	public class InvalidValueException : ProcessFlow2005Exception
	{
		public InvalidValueException(string Message) : base(Message) {}
	}
}

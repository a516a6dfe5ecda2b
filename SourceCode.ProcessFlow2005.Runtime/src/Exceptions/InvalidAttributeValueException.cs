using System;

namespace SourceCode.ProcessFlow2005.Runtime.Exceptions
{
	/// <summary>
	/// An XML attribute or a parameter holds an invalid value.
	/// </summary>
	public class InvalidAttributeValueException : ProcessFlow2005Exception
	{
		public InvalidAttributeValueException(string Message) : base(Message) {}
	}
}

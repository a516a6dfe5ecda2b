using System;

namespace SourceCode.ProcessFlow2005.Runtime.Exceptions
{
	/// <summary>
	/// A method or constructor was given an invalid argument.
	/// </summary>
	public class InvalidParameterException : ProcessFlow2005Exception
	{
		public InvalidParameterException(string Message) : base(Message) {}
	}
}

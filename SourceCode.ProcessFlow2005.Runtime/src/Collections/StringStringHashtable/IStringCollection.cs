namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	/// <summary>
	/// Typed collection of strings, as the Keys and Values views of the string dictionary return it.
	/// </summary>
	public interface IStringCollection
	{
		int Count{get;}

		IStringEnumerator GetEnumerator();
	}
}

/*
 * Typed enumerator contract yielding string items, with move and reset.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	public interface IStringEnumerator
	{
		string Current{get;}
		bool MoveNext();
		void Reset();
	}
}

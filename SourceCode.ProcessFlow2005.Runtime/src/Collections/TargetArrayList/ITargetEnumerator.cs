/*
 * Typed enumerator contract yielding Target items, with move and reset.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.TargetArrayList
{
	public interface ITargetEnumerator
	{
		Target Current{get;}
		bool MoveNext();
		void Reset();
	}
}

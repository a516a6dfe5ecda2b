/*
 * Typed enumerator contract yielding Member items, with move and reset.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.MemberArrayList
{
	public interface IMemberEnumerator
	{
		Member Current{get;}
		bool MoveNext();
		void Reset();
	}
}

/*
 * Typed enumerator contract yielding Step items, with move and reset.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StepArrayList
{
	public interface IStepEnumerator
	{
		Step Current{get;}
		bool MoveNext();
		void Reset();
	}
}

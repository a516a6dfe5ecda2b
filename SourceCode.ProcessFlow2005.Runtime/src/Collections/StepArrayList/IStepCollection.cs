/*
 * Typed collection contract over Step items: count, synchronization root, copying and typed
 * enumeration.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StepArrayList
{
	public interface IStepCollection
	{
		int Count{get;}
		bool IsSynchronized{get;}
		object SyncRoot{get;}

		void CopyTo(Step[] array, int arrayIndex);
		IStepEnumerator GetEnumerator();
	}
}

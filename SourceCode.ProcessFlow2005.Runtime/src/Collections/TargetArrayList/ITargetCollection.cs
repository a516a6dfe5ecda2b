/*
 * Typed collection contract over Target items: count, synchronization root, copying and typed
 * enumeration.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.TargetArrayList
{
	public interface ITargetCollection
	{
		int Count{get;}
		bool IsSynchronized{get;}
		object SyncRoot{get;}

		void CopyTo(Target[] array, int arrayIndex);
		ITargetEnumerator GetEnumerator();
	}
}

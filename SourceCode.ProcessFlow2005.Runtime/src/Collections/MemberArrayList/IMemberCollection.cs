/*
 * Typed collection contract over Member items: count, synchronization root, copying and typed
 * enumeration.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.MemberArrayList
{
	public interface IMemberCollection
	{
		int Count{get;}
		bool IsSynchronized{get;}
		object SyncRoot{get;}

		void CopyTo(Member[] array, int arrayIndex);
		IMemberEnumerator GetEnumerator();
	}
}

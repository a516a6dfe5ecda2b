/*
 * Typed collection contract over StringStringEntry items: count, synchronization root, copying and
 * enumeration.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	public interface IStringStringCollection
	{
		int Count{get;}
		bool IsSynchronized{get;}
		object SyncRoot{get;}

		void CopyTo(StringStringEntry[] array, int arrayIndex);
		IStringStringEnumerator GetEnumerator();
	}
}

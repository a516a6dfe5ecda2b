/*
 * Enumerator over StringStringEntry items that also exposes the current entry's key and value.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	public interface IStringStringEnumerator
	{
		StringStringEntry Current{get;}
		StringStringEntry Entry{get;}
		string Key{get;}
		string Value{get;}

		bool MoveNext();
		void Reset();
	}
}

/*
 * Indexed, editable list of StringStringEntry items, adding index access, insertion, search and
 * removal by entry or position to the entry collection contract.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	public interface IStringStringList : IStringStringCollection
	{
		bool IsFixedSize{get;}
		bool IsReadOnly{get;}

		StringStringEntry this[int index]{get;set;}
		int Add(StringStringEntry entry);
		void Clear();
		bool Contains(StringStringEntry entry);
		int IndexOf(StringStringEntry entry);
		void Insert(int index, StringStringEntry entry);
		void Remove(StringStringEntry entry);
		void RemoveAt(int index);
	}
}

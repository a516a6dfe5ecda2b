/*
 * Indexed, editable list of Target items, adding index access, insertion, search and removal by
 * value or position to the Target collection contract.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.TargetArrayList
{
	public interface ITargetList : ITargetCollection
	{
		bool IsFixedSize{get;}
		bool IsReadOnly{get;}

		Target this[int index]{get;set;}
		int Add(Target value);
		void Clear();
		bool Contains(Target value);
		int IndexOf(Target value);
		void Insert(int index, Target value);
		void Remove(Target value);
		void RemoveAt(int index);
	}
}

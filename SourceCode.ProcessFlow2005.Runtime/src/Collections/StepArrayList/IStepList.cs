/*
 * Indexed, editable list of Step items, adding index access, insertion, search and removal to the
 * Step collection contract.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StepArrayList
{
	public interface IStepList : IStepCollection
	{
		bool IsFixedSize{get;}
		bool IsReadOnly{get;}

		Step this[int index]{get;set;}
		int Add(Step value);
		void Clear();
		bool Contains(Step value);
		int IndexOf(Step value);
		void Insert(int index, Step value);
		void Remove(Step value);
		void RemoveAt(int index);
	}
}

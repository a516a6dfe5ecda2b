/*
 * Stores Step objects in an untyped ArrayList and exposes a full typed list over it: indexed get
 * and set, add, insert, remove and search. Every member forwards to the ArrayList, and reads cast
 * back to Step. Order is insertion order unless Insert or the setter changes it.
 */
using System;
using System.Collections;

namespace SourceCode.ProcessFlow2005.Runtime.Collections.StepArrayList
{
	/// <summary>
	/// Ordered, serializable list of Step objects, kept in an ArrayList.
	/// </summary>
	[Serializable]
	public class StepArrayList : IStepList
	{
		private ArrayList mItems = new ArrayList();

		public int Count { get { return mItems.Count; } }
		public bool IsSynchronized { get { return mItems.IsSynchronized; } }
		public object SyncRoot { get { return mItems.SyncRoot; } }
		public bool IsFixedSize { get { return mItems.IsFixedSize; } }
		public bool IsReadOnly { get { return mItems.IsReadOnly; } }

		public Step this[int index]
		{
			get { return (Step) mItems[index]; }
			// Replaces the step in an existing slot. It cannot grow the list, so an index equal to
			// Count throws.
			set { mItems[index] = value; }
		}

		public int Add(Step value) { return mItems.Add(value); }
		public void Clear() { mItems.Clear(); }
		public bool Contains(Step value) { return mItems.Contains(value); }
		/// <summary>
		/// Compares with Equals and returns -1 when the step is absent.
		/// </summary>
		public int IndexOf(Step value) { return mItems.IndexOf(value); }
		/// <summary>
		/// An index equal to Count appends. Later items shift up by one.
		/// </summary>
		public void Insert(int index, Step value) { mItems.Insert(index, value); }
		/// <summary>
		/// Removes only the first match, and does nothing if the step is absent.
		/// </summary>
		public void Remove(Step value) { mItems.Remove(value); }
		public void RemoveAt(int index) { mItems.RemoveAt(index); }
		public void CopyTo(Step[] array, int arrayIndex) { mItems.CopyTo(array, arrayIndex); }

		public IStepEnumerator GetEnumerator() { return new Enumerator(mItems.GetEnumerator()); }

		private class Enumerator : IStepEnumerator
		{
			private IEnumerator mInner;
			public Enumerator(IEnumerator Inner) { mInner = Inner; }
			public Step Current { get { return (Step) mInner.Current; } }
			public bool MoveNext() { return mInner.MoveNext(); }
			public void Reset() { mInner.Reset(); }
		}
	}
}

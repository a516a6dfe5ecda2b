/*
 * Stores Target objects in an untyped ArrayList and exposes a full typed list over it. Every
 * member forwards to the ArrayList, and each read casts back to Target. Order is insertion order
 * unless Insert or the indexer setter changes it. Null can be stored and reads back as null.
 */
using System;
using System.Collections;

namespace SourceCode.ProcessFlow2005.Runtime.Collections.TargetArrayList
{
	/// <summary>
	/// Ordered, serializable list of Target objects, kept in an ArrayList.
	/// </summary>
	[Serializable]
	public class TargetArrayList : ITargetList
	{
		private ArrayList mItems = new ArrayList();

		public int Count { get { return mItems.Count; } }
		public bool IsSynchronized { get { return mItems.IsSynchronized; } }
		public object SyncRoot { get { return mItems.SyncRoot; } }
		public bool IsFixedSize { get { return mItems.IsFixedSize; } }
		public bool IsReadOnly { get { return mItems.IsReadOnly; } }

		public Target this[int index]
		{
			get { return (Target) mItems[index]; }
			// Only replaces an existing slot. It cannot append, so an index of Count throws
			// ArgumentOutOfRangeException.
			set { mItems[index] = value; }
		}

		public int Add(Target value) { return mItems.Add(value); }
		public void Clear() { mItems.Clear(); }
		/// <summary>
		/// Contains, IndexOf and Remove find a target with Equals.
		/// </summary>
		public bool Contains(Target value) { return mItems.Contains(value); }
		public int IndexOf(Target value) { return mItems.IndexOf(value); }
		/// <summary>
		/// Inserting at Count appends. For example, in a list of 2, Insert(1, t) moves the old
		/// second item to index 2.
		/// </summary>
		public void Insert(int index, Target value) { mItems.Insert(index, value); }
		public void Remove(Target value) { mItems.Remove(value); }
		public void RemoveAt(int index) { mItems.RemoveAt(index); }
		public void CopyTo(Target[] array, int arrayIndex) { mItems.CopyTo(array, arrayIndex); }

		public ITargetEnumerator GetEnumerator() { return new Enumerator(mItems.GetEnumerator()); }

		/// <summary>
		/// Changing the list during a walk makes the next MoveNext throw InvalidOperationException.
		/// </summary>
		private class Enumerator : ITargetEnumerator
		{
			private IEnumerator mInner;
			public Enumerator(IEnumerator Inner) { mInner = Inner; }
			public Target Current { get { return (Target) mInner.Current; } }
			public bool MoveNext() { return mInner.MoveNext(); }
			public void Reset() { mInner.Reset(); }
		}
	}
}

/*
 * Stores Member objects in an untyped ArrayList and exposes a typed view over it. The indexer and
 * the enumerator cast each stored object back to Member. Members can only be added, never removed
 * or replaced. Count, IsSynchronized and SyncRoot pass through from the ArrayList unchanged.
 */
using System;
using System.Collections;

namespace SourceCode.ProcessFlow2005.Runtime.Collections.MemberArrayList
{
	/// <summary>
	/// Ordered, serializable list of Member objects, kept in an ArrayList.
	/// </summary>
	[Serializable]
	public class MemberArrayList : IMemberCollection
	{
		private ArrayList mItems = new ArrayList();

		public int Count { get { return mItems.Count; } }
		public bool IsSynchronized { get { return mItems.IsSynchronized; } }
		public object SyncRoot { get { return mItems.SyncRoot; } }

		/// <summary>
		/// An index outside 0..Count-1 makes the ArrayList throw ArgumentOutOfRangeException. A
		/// stored null comes back as null.
		/// </summary>
		public Member this[int index] { get { return (Member) mItems[index]; } }

		/// <summary>
		/// Returns the zero-based slot the item went into, so the first Add returns 0 and the third
		/// returns 2.
		/// </summary>
		public int Add(Member value) { return mItems.Add(value); }
		public void CopyTo(Member[] array, int arrayIndex) { mItems.CopyTo(array, arrayIndex); }

		public IMemberEnumerator GetEnumerator() { return new Enumerator(mItems.GetEnumerator()); }

		/// <summary>
		/// Wraps the ArrayList's own enumerator, so changing the list during a walk makes MoveNext
		/// throw InvalidOperationException.
		/// </summary>
		private class Enumerator : IMemberEnumerator
		{
			private IEnumerator mInner;
			public Enumerator(IEnumerator Inner) { mInner = Inner; }
			public Member Current { get { return (Member) mInner.Current; } }
			public bool MoveNext() { return mInner.MoveNext(); }
			public void Reset() { mInner.Reset(); }
		}
	}
}

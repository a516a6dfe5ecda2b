/*
 * Maps string keys to string values in a Hashtable whose key equality comes from the provider and
 * comparer passed in. The typed indexer, Keys, Values and the enumerator cast the Hashtable's
 * objects back to string, or wrap them in StringStringEntry. Enumeration and CopyTo follow the
 * Hashtable's bucket order, not insertion order.
 */
using System;
using System.Collections;

namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	/// <summary>
	/// Serializable string-to-string dictionary kept in a Hashtable; a missing key reads as null.
	/// </summary>
	[Serializable]
	public class StringStringHashtable : IStringStringDictionary
	{
		private Hashtable mItems;

		/// <summary>
		/// With the case-insensitive provider and comparer that Step passes, "Owner" and "owner"
		/// are one key. A capacity of 0 lets the table grow on demand.
		/// </summary>
		public StringStringHashtable(int capacity, IHashCodeProvider provider, IComparer comparer)
		{
			mItems = new Hashtable(capacity, provider, comparer);
		}

		public int Count { get { return mItems.Count; } }
		public bool IsSynchronized { get { return mItems.IsSynchronized; } }
		public object SyncRoot { get { return mItems.SyncRoot; } }
		public bool IsFixedSize { get { return mItems.IsFixedSize; } }
		public bool IsReadOnly { get { return mItems.IsReadOnly; } }

		public string this[string key]
		{
			// A missing key reads as null rather than throwing, and a null key throws
			// ArgumentNullException.
			get { return (string) mItems[key]; }
			// Adds the key or overwrites its value, whereas Add throws ArgumentException on a key
			// that already exists.
			set { mItems[key] = value; }
		}

		/// <summary>
		/// These wrap the Hashtable's own key and value collections rather than copying them, so
		/// later changes to the table show through.
		/// </summary>
		public IStringCollection Keys { get { return new StringCollection(mItems.Keys); } }
		public IStringCollection Values { get { return new StringCollection(mItems.Values); } }

		public void Add(string key, string value) { mItems.Add(key, value); }
		public void Clear() { mItems.Clear(); }
		public bool Contains(string key) { return mItems.Contains(key); }
		public void Remove(string key) { mItems.Remove(key); }

		/// <summary>
		/// Writes Count entries starting at arrayIndex. If the array runs out of room, the copy
		/// throws after the earlier slots have already been written.
		/// </summary>
		public void CopyTo(StringStringEntry[] array, int arrayIndex)
		{
			foreach (DictionaryEntry Entry in mItems)
			{
				array[arrayIndex++] = new StringStringEntry((string) Entry.Key, (string) Entry.Value);
			}
		}

		public IStringStringEnumerator GetEnumerator() { return new Enumerator(mItems.GetEnumerator()); }

		private class Enumerator : IStringStringEnumerator
		{
			private IDictionaryEnumerator mInner;
			public Enumerator(IDictionaryEnumerator Inner) { mInner = Inner; }
			public StringStringEntry Current { get { return Entry; } }
			/// <summary>
			/// Each read builds a new entry from the current Key and Value, so it is valid only
			/// after MoveNext returns true.
			/// </summary>
			public StringStringEntry Entry { get { return new StringStringEntry(Key, Value); } }
			public string Key { get { return (string) mInner.Key; } }
			public string Value { get { return (string) mInner.Value; } }
			public bool MoveNext() { return mInner.MoveNext(); }
			public void Reset() { mInner.Reset(); }
		}

		private class StringCollection : IStringCollection
		{
			private ICollection mInner;
			public StringCollection(ICollection Inner) { mInner = Inner; }
			public int Count { get { return mInner.Count; } }
			public IStringEnumerator GetEnumerator() { return new StringEnumerator(mInner.GetEnumerator()); }
		}

		private class StringEnumerator : IStringEnumerator
		{
			private IEnumerator mInner;
			public StringEnumerator(IEnumerator Inner) { mInner = Inner; }
			public string Current { get { return (string) mInner.Current; } }
			public bool MoveNext() { return mInner.MoveNext(); }
			public void Reset() { mInner.Reset(); }
		}
	}
}

using System;

namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	/// <summary>
	/// One key/value pair of strings, as the string dictionary yields it.
	/// </summary>
	[Serializable]
	public struct StringStringEntry
	{
		private string mKey;
		private string mValue;

		public StringStringEntry(string key, string value)
		{
			mKey = key;
			mValue = value;
		}

		public string Key { get { return mKey; } }
		public string Value { get { return mValue; } }
	}
}

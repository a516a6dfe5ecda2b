/*
 * Dictionary contract mapping string keys to string values, with key and value collections, add,
 * remove, lookup and clearing.
 */
namespace SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable
{
	public interface IStringStringDictionary : IStringStringCollection
	{
		bool IsFixedSize{get;}
		bool IsReadOnly{get;}

		string this[string key]{get;set;}
		IStringCollection Keys{get;}
		IStringCollection Values{get;}

		void Add(string key, string value);
		void Clear();
		bool Contains(string key);
		void Remove(string key);

	}
}

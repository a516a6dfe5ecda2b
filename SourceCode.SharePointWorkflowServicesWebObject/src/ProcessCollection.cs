/*
 * Typed list of Process items built on CollectionBase. GetProcess does a linear search for the
 * first item whose Name equals the argument, case-sensitively, and returns null when none matches.
 */
using System;
using System.Collections;

namespace SourceCode.SharePointWorkflowServicesWebObject
{
	[Serializable()]
	public class ProcessCollection:CollectionBase
	{
		public int Add(Process item)
		{
			// Returns the zero-based index the item was stored at.
			return this.InnerList.Add(item);
		}

		public void RemoveAt(Int32 index)
		{
			base.RemoveAt(index);
		}
		public void Remove( Process item )
		{
			InnerList.Remove( item );
		}
		public void Insert( int index, Process item )
		{
			InnerList.Insert( index, item);
		}

		
		public Process this[Int32 index]
		{
			get
			{
				return ( (Process)InnerList[index]);
			}
			set
			{
				InnerList[index] = value;
			}
		}

		public Process GetProcess(string name)
		{
			Process p = null;
			foreach(Process _p in this.InnerList)
			{
				if(_p.Name == name)
				{
					p = _p;
					break;
				}
			}
			return p;
		}
	}
}

using System;
using System.Collections;
using System.Text;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class ConfigCollectionBase : CollectionBase, IConfigurableWorkflow
	{
		/// <summary>
		/// Root name of the nodes based on type of object this is used with
		/// </summary>
		public string rootName;

		public ConfigCollectionBase()
		{
		}

		/// <summary>
		/// Checks for existance of an object
		/// </summary>
		/// <param name="SOB">The object to check</param>
		/// <returns></returns>
		public bool doesObjectExist(ISortableObject SOB)
		{
			foreach(ISortableObject sob in List)
			{
				if(SOB.UniqueID() == sob.UniqueID())
					return true;
			}
			return false;
		}

		/// <summary>
		/// Adds an object to the collection
		/// </summary>
		/// <param name="DO"></param>
		public void Add(ISortableObject DO)
		{
			//if the object traget already exist remove it and add newly configured one
			if(this.doesObjectExist(DO))
			{
				this.Remove(DO);
			}

			//handle ordering
			int newOrder = DO.getOrder();

			bool hasMatch = false;
			if(newOrder==-1)
			{
				DO.setOrder(this.List.Count);
			}
			else
			{
				foreach (ISortableObject sob in List)
				{
					if(sob.getOrder() == newOrder)
					{
						hasMatch = true;
						break;
					}
				}

				if(hasMatch)
				{
					DO.setOrder(this.List.Count);
				}
			}

			List.Add(DO);
		}

		/// <summary>
		/// Removes an object from the collection
		/// </summary>
		/// <param name="DO">The object to remove</param>
		public void Remove(ISortableObject DO)
		{
			foreach (ISortableObject sob in List)
			{
				if(sob.UniqueID() == DO.UniqueID())
				{
					int deletedOrder = sob.getOrder();
					List.Remove(sob);
					reorderFromDeleted(deletedOrder);
					break;
				}
			}
		}

		/// <summary>
		/// Removes an object from the collection by its index
		/// </summary>
		/// <param name="index">The index of the object to remove</param>
		public void Remove(int index)
		{
			if(index > Count-1 || index < 0)
			{
				throw (new Exception("Cannot remove, index out of bounds!"));
			}
			
			int deletedOrder = (( ISortableObject)List[index]).getOrder();
			List.RemoveAt(index);
			reorderFromDeleted(deletedOrder);
		}

		protected void reorderFromDeleted(int deletedOrder)
		{
			foreach (ISortableObject sob in List)
			{
				if(sob.getOrder() > deletedOrder)
				{
					sob.setOrder(sob.getOrder() - 1);					
				}
			}
		}

		/// <summary>
		/// sorts the sortable objects
		/// </summary>
		public void Resort()
		{
			InnerList.Sort(new OrderComparer());
		}

		public string getXML()
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("<");
			sb.Append(rootName);
			sb.Append(">");

			foreach(IConfigurableWorkflow iw in List)
			{
				sb.Append(iw.getXML());
			}
			sb.Append("</");
			sb.Append(rootName);
			sb.Append(">");

			return sb.ToString();
		}


		#region IComparer Implmentation

		private class OrderComparer: IComparer
		{
			#region IComparer Implmentation
			public int Compare(Object x, Object y)
			{
				ISortableObject m_X = (ISortableObject)x;
				ISortableObject m_Y = (ISortableObject)y;

				return m_X.getOrder() - m_Y.getOrder();
			}

			#endregion
		}

		#endregion
	}


}

using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class DestObjectCollection : ConfigCollectionBase, IConfigurableWorkflow
	{
		public string Type;
		public DestObjectCollection()
		{
			rootName = "DestObjects";
		}

		/// <summary>
		/// Adds a destination object to the collection
		/// </summary>
		/// <param name="DO"></param>
		public void Add(DestObject DO)
		{
			base.Add(DO);
		}

		/// <summary>
		/// Removes a destination object from the collection by its ID
		/// </summary>
		/// <param name="ID"></param>
		public void Remove(string ID)
		{
			foreach (DestObject dest in List)
			{
				if(dest.ID == ID)
				{
					base.Remove(dest);
					break;
				}
			}
		}
	}
}

using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class DocumentLibraryCollection : ConfigCollectionBase, IConfigurableWorkflow
	{
		public DocumentLibraryCollection()
		{
			rootName = "PublishLocations";
			//add default
			this.Add(new DocumentLibrary("SourceSPS"));
		}

	
		/// <summary>
		/// Adds a document library to the collection
		/// </summary>
		/// <param name="DL"></param>
		private void Add(DocumentLibrary DL)
		{
			List.Add(DL);	
		}

		/// <summary>
		/// Remove a document library from the collection
		/// </summary>
		/// <param name="index"></param>
		public new void Remove(int index)
		{
			if(index > Count-1 || index < 0)
			{
				throw (new Exception("Cannot remove, index out of bounds!"));
			}
			List.RemoveAt(index);
		}

		/// <summary>
		/// Returns a DocumentLibrary by its index
		/// </summary>
		/// <param name="Index"></param>
		public DocumentLibrary Item(int Index)
		{
			return (DocumentLibrary)(List[Index]);
		}

		/// <summary>
		/// Returns a DocumentLibrary by its type
		/// </summary>
		/// <param name="Type"></param>
		public DocumentLibrary Item(string Type)
		{
			foreach (DocumentLibrary doc in List)
			{
				if(doc.Type == Type)
				{
					return doc;
				}
			}
			return null;
		}
	}
}

using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class ActionsCollection : ConfigCollectionBase, IConfigurableWorkflow
	{
		public string Type;
	
		public ActionsCollection()
		{
			rootName = "Actions";
		}

		/// <summary>
		/// Adds an action to the collection
		/// </summary>
		/// <param name="Act"></param>
		public void Add(Action Act)
		{
			base.Add(Act);	
		}

	
		public Action Item(int Index)
		{
			return (Action)(List[Index]);
		}
	}
}

using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class Report : ISortableObject
	{
		public string Name;
		public string Description;
		public string Panel;
		public string Type;

		public Report()
		{	

		}

		#region Implementation of ISortableObject
		public int getOrder()
		{
			return 0;
		}

		public void setOrder(int newOrder)
		{
		}

		public string UniqueID()
		{
			return null;
		}
		#endregion
	}
}

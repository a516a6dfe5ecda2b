using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	public class ReportsCollection : ConfigCollectionBase, IConfigurableWorkflow
	{
		public ReportsCollection()
		{
			rootName = "Reports";
		}

		/// <summary>
		/// Adds a report to the collection
		/// </summary>
		/// <param name="report"></param>
		public void Add(Report report)
		{
			base.Add(report);	
		}
	
		public Report Item(int Index)
		{
			return (Report)(List[Index]);
		}
	}
}

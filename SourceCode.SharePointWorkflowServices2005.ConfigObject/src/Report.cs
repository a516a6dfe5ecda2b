/*
 * A named report written out by reflection. Its order is always 0 and setOrder does nothing, so
 * collection renumbering never changes it; Name alone identifies it.
 */
using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class Report : IConfigurableWorkflow, ISortableObject
	{
		public string Name;
		public string Description;
		public string Panel;
		public string Type;

		public Report()
		{	

		}

		#region Serialized XML Generators

		public string getXML()
		{
			return getXMLHelper.getXMLusingReflection(this);
		}

		#endregion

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
			return Name;
		}
		#endregion
	}
}

/*
 * Holds one configured workflow action as public fields and renders them as XML through the
 * reflection helper. It implements ISortableObject so a ConfigCollectionBase can order it by Order
 * and treat two actions with the same Name as one.
 */
using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class Action : IConfigurableWorkflow, ISortableObject
	{
		public ActionTypes Type;
		public string ActionBase;
		public string Name;
		public string Description;
		public int Order;
		public string SerializedXML;
		public string IPCProcess;
		public string Panel;
		public string UserNote;
		public bool AllowMultiple;
		public string Status;
	
		public Action()
		{	

			ActionBase = ""; 
			Name = "";
			Description = "";
			// A value of -1 makes ConfigCollectionBase.Add assign the next position, which is the
			// current item count.
			Order = -1;
			SerializedXML = "";
			IPCProcess = ""; 
			UserNote = "";
			AllowMultiple = false;
			Status = "";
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
			return Order;
		}
	
		public void setOrder(int newOrder)
		{
			Order = newOrder;
		}
	
		public string UniqueID()
		{
			return Name;

		}
		#endregion
	}
}

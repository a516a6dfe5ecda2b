/*
 * Describes one destination of a stage as public fields written out by reflection. A
 * DestObjectCollection orders it by Order and treats two objects with the same Name as one.
 */
using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	[Serializable] 
	public class DestObject : IConfigurableWorkflow, ISortableObject
	{
		public string Name;
		public string CN;
		public string ADName;
		public string Instruction;
		public string email;
		public string ID;
		public string emailNotify;
		public string Type;
		public string ForwardType;
		public bool Authorize;
		public Escalation Escalation;
		public int Order = -1;
	
		public DestObject()
		{	
			// Each new instance gets a fresh GUID string, which
			// DestObjectCollection.Remove(string) matches on.
			ID = System.Guid.NewGuid().ToString();
			Escalation = new Escalation();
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
	
		public string UniqueID()
		{
			return Name;

		}
		
		public void setOrder(int newOrder)
		{
			Order = newOrder;
		}
		#endregion
	}
}

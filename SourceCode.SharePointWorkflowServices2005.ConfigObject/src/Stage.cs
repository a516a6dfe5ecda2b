/*
 * One workflow stage that holds its destinations and escalation. It writes its XML by hand and is
 * ordered by Number in a StageCollection.
 */
using System;
using System.Text;
using System.Security;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class Stage : IConfigurableWorkflow, ISortableObject
	{
		public int Number;
		public string Type;
		public string Title;
		public string Description;
		public int RequiredApprovals;
		public DestObjectCollection DestinationObjects;
		public Escalation Escalation;

		public Stage()
		{
			DestinationObjects = new DestObjectCollection();
			Escalation = new Escalation();
			// New stages default to serial, one of the two types ProcessUserViewXML builds targets
			// for.
			Type = "serial";
			Title="";
			Description="";
		}
	
		
		#region Serialized XML Generators
		public string getXML()
		{
			StringBuilder sb = new StringBuilder();

			sb.Append("<Stage>");
				sb.Append("<Number>");
					sb.Append(Number);
				sb.Append("</Number>");
				sb.Append("<Type>");
					sb.Append(SecurityElement.Escape(Type));
				sb.Append("</Type>");
				sb.Append("<Title>");
					sb.Append(SecurityElement.Escape(Title));
				sb.Append("</Title>");
				sb.Append("<Description>");
					sb.Append(SecurityElement.Escape(Description));
				sb.Append("</Description>");
				
				sb.Append(DestinationObjects.getXML());
				sb.Append(Escalation.getXML());
			sb.Append("</Stage>");			
			return sb.ToString();
		}

		#endregion

		#region Implementation of ISortableObject
		public int getOrder()
		{
			return Number;
		}
	
		public void setOrder(int newOrder)
		{
			Number = newOrder;
		}
	
		/// <summary>
		/// Title and Type together form the identity; for example, Review and serial give
		/// Review_serial. Adding another serial stage titled Review therefore replaces the first
		/// one in ConfigCollectionBase.Add.
		/// </summary>
		public string UniqueID()
		{
			return Title+"_"+Type;
		}
		#endregion
	}
}

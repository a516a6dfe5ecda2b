/*
 * Escalation settings held as public fields, all false or zero by default. The reflection helper
 * writes them out, and createFromXML reads them back by matching each child element to the field
 * of the same name.
 */
using System;
using System.Xml;
using System.Reflection;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	[Serializable] 
	public class Escalation : IConfigurableWorkflow
	{
		public bool Enabled;
		public bool EmailSpecific;
		public string EmailAddressSpecific;
		public string EscalationMessage;
		public string EscalationName;
		public bool EmailCurrentUsers;
		public bool EmailOriginator;
		public int Days;
		public int Hours;
		public int Minutes;
		public bool Repeated;
		public int RepeatedTimes;

		public Escalation()
		{	
			//none defaults to false;

		}

		#region Serialized XML Generators

		public string getXML()
		{	
			return getXMLHelper.getXMLusingReflection(this);
		}

		/// <summary>
		/// Creates an Esclaction from an XML
		/// </summary>
		/// <param name="XML"></param>
		/// <returns></returns>
		public static Escalation createFromXML(string XML)
		{
			Escalation thisEscalation = new Escalation();

			Type myType = thisEscalation.GetType();
		
			XmlDocument xdoc = new XmlDocument();
			// A null resolver stops the document from fetching external resources such as DTDs.
			xdoc.XmlResolver = null;
			xdoc.LoadXml(XML);
			foreach(XmlNode child in xdoc.DocumentElement.ChildNodes)
			{
				object theObject = null;

				// Non-string fields are converted by their static Parse method; for example,
				// <Days>3</Days> becomes int.Parse("3") = 3. An element with no matching public
				// field makes GetField return null, and the call throws.
				if(myType.GetField(child.Name).FieldType != typeof(string))
				{
					theObject = myType.GetField(child.Name).FieldType.InvokeMember("Parse", BindingFlags.InvokeMethod, null, thisEscalation, new Object[]{child.InnerText});	
				}
				else
				{
					theObject = child.InnerText;
				}
				myType.GetField(child.Name).SetValue(thisEscalation, theObject);
			}

			return thisEscalation;
		}



		#endregion
	}

}

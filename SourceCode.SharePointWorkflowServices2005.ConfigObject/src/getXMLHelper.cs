/*
 * Shared XML helpers. SerializeData and DeSerializeData wrap XmlSerializer for a given type, and
 * getXMLusingReflection builds XML from an object's public fields; several config classes call it
 * from their getXML.
 */
using System;
using System.Text;
using System.Reflection;
using System.Xml.Serialization;
using System.IO;
using System.Security;
using System.Xml;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	public class getXMLHelper
	{



		public static string SerializeData(object theClass, System.Type type)
		{		
			string xmlizedString = "";

			try
			{
				XmlSerializer xmlSerializer = new XmlSerializer(type);
				StringWriter sw = new StringWriter();
				XmlWriterSettings settings = new XmlWriterSettings();
				// Omitting the declaration lets the result be placed inside another element, as
				// Config.getXML does.
				settings.OmitXmlDeclaration = true;
				settings.Indent = true;
				XmlWriter writer = XmlWriter.Create(sw, settings);
				xmlSerializer.Serialize(writer, theClass);
				// Closing the writer flushes it; reading sw before this could miss buffered text.
				writer.Close();
				xmlizedString = sw.ToString();
			}
			catch
			{
				throw;
			}
			return xmlizedString;
		}

		public static object DeSerializeData(object theClass, string ClassData, Type type)
		{					
			try
			{
				XmlSerializer xmlSerializer = new XmlSerializer(type);
				StringReader xmlizedString = new StringReader(ClassData);
				theClass = xmlSerializer.Deserialize(xmlizedString);		
				return theClass;
			}
			catch
			{
				throw;
			}
		}


		/// <summary>
		/// Gets XML representation of any FlatNode (using reflection)
		/// </summary>
		/// <param name="objThis"></param>
		/// <returns></returns>				
		public static string getXMLusingReflection(object objThis)
		{		
			Type myType = objThis.GetType();				
			// Only public instance fields declared on the runtime type itself are written;
			// properties and inherited fields are left out.
			FieldInfo[] Fields = myType.GetFields(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly);				

			StringBuilder sb = new StringBuilder();

			sb.Append("<");
			sb.Append(myType.Name);
			sb.Append(">");

			foreach(FieldInfo info in Fields)
			{
				sb.Append("<");
				sb.Append(info.Name);
				sb.Append(">");	

				object result = objThis.GetType().GetField(info.Name).GetValue(objThis);		
				// A null field gives an empty element. A value that is not a config object is
				// written as its escaped ToString text, so a bool shows as True or False.
				if(result is IConfigurableWorkflow)
				{
					sb.Append(((IConfigurableWorkflow)result).getXML()); //a nested object writes its own XML
				}
				else if(result != null)
				{
					sb.Append(SecurityElement.Escape(result.ToString())); //the actual fieldValue object
				}

				sb.Append("</");
				sb.Append(info.Name);
				sb.Append(">");	
				
			}

			sb.Append("</");
			sb.Append(myType.Name);
			sb.Append(">");
			
			return sb.ToString();
		}
	}
}

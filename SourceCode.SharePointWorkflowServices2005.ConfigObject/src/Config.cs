/*
 * Root of a workflow configuration: it owns the settings, the stages, a source document library,
 * and the approval and declined action lists, and renders them three ways. getXML joins each
 * child's own XML inside a Configuration element. getSerializedXML and getSerializedBinary write
 * the whole object graph with the SOAP formatter, and createObject reads that text back through a
 * binder that limits which types may be created. ProcessUserViewXML builds a separate document
 * that lists each stage as a step, with pending targets for its destinations, in the order Stages
 * holds them.
 */
using System;
using System.Text;
using System.IO;
using System.Collections;
using System.Reflection;
using Soap = System.Runtime.Serialization.Formatters.Soap;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters;
using System.Security;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	[Serializable]
	public class Config : IConfigurableWorkflow
	{
		#region Fields
		public cSetting Settings;
		public StageCollection Stages;
		public DocumentLibrary SourceDocumentLibrary;
		public ActionsCollection ApprovalActions;
		public ActionsCollection DeclinedActions;

		#endregion

		/// <summary>
		/// Every member is created here, so the XML generators can call getXML on each one without
		/// null checks. The rootName values become the element names the collections write, which
		/// keeps ApprovalActions and DeclinedActions apart in the output even though both are
		/// ActionsCollection.
		/// </summary>
		public Config()
		{
			Stages = new StageCollection();
			Stages.rootName = "Stages";
			Settings = new cSetting();
			ApprovalActions = new ActionsCollection();
			ApprovalActions.rootName = "ApprovalActions";
			DeclinedActions = new ActionsCollection();
			DeclinedActions.rootName = "DeclinedActions";
			SourceDocumentLibrary = new DocumentLibrary("SourceSPS");
		}
		
		/// <summary>
		/// Workflow-level settings written field by field through reflection. The nested Escalation
		/// writes its own XML inside the Escalation element, and Title becomes the name in
		/// ProcessUserViewXML.
		/// </summary>
		[Serializable]
		public class cSetting: IConfigurableWorkflow
		{
			public bool CanExtend = false;
			public string Title = "";
			public string Description = "";
			public int Stages = 0;
			public string Type = "";
			public string Event = "";
			public Escalation Escalation = new Escalation();
	

			public string getXML()
			{
				return getXMLHelper.getXMLusingReflection(this);
			}
		}

		/// <summary>
		/// Maps each type named in the SOAP data to a Type, or throws SerializationException. It
		/// accepts two kinds of type: one from this assembly that also lies in this namespace, and
		/// a core-library type that passes isAllowedCoreType. Assemblies are compared by simple
		/// name only, so a version or key in the data does not affect the match.
		/// </summary>
		private sealed class ConfigTypeBinder : SerializationBinder
		{
			public override Type BindToType(string assemblyName, string typeName)
			{
				string simpleName = new AssemblyName(assemblyName).Name;

				Assembly ownAssembly = typeof(Config).Assembly;
				if (simpleName == ownAssembly.GetName().Name)
				{
					// GetType returns null for a name the assembly lacks; that case falls through
					// to the core check and then to the exception.
					Type ownType = ownAssembly.GetType(typeName);
					if (ownType != null && ownType.Namespace == typeof(Config).Namespace)
					{
						return ownType;
					}
				}

				Assembly coreAssembly = typeof(object).Assembly;
				if (simpleName == coreAssembly.GetName().Name)
				{
					Type coreType = coreAssembly.GetType(typeName);
					if (coreType != null && isAllowedCoreType(coreType))
					{
						return coreType;
					}
				}

				throw new SerializationException("Unexpected type in configuration data: " + typeName);
			}

			/// <summary>
			/// Array levels are stripped first, so string[][] is judged as string. ArrayList is
			/// allowed because CollectionBase keeps its items in one, and primitives such as int
			/// and bool are allowed for plain fields.
			/// </summary>
			private static bool isAllowedCoreType(Type type)
			{
				while (type.IsArray)
				{
					type = type.GetElementType();
				}
				return type == typeof(ArrayList) || type == typeof(object) || type == typeof(string) || type.IsPrimitive;
			}
		}

		#region Methods

		/// <summary>
		/// Reads text produced by getSerializedXML back into a Config. The string is encoded as
		/// UTF-8 to match the decoding there. Any failure, including a type the binder rejects,
		/// reaches the caller, and the stream is closed in every case.
		/// </summary>
		public static Config createObject(string XML)
		{
			byte[] byteArray = System.Text.Encoding.UTF8.GetBytes(XML); 
			MemoryStream xmlData = new MemoryStream(byteArray);

			Config thisConfig = null;
			try
			{
				Soap.SoapFormatter formatter = new Soap.SoapFormatter();
				// With Simple style, assemblies are loaded by partial name, so exact versions are
				// not required; the binder then decides which type is used.
				formatter.AssemblyFormat = FormatterAssemblyStyle.Simple;
				formatter.Binder = new ConfigTypeBinder();

				// The cast throws InvalidCastException if the root object in the data is some
				// other allowed type.
				thisConfig=(Config)formatter.Deserialize(xmlData);

			}
			catch(Exception ex)
			{
				throw(ex);
			}
			finally
			{
				if(xmlData!=null)
				{
					xmlData.Close();
				}
			}
			return thisConfig;
		}

		/// <summary>
		/// Gets a soap serialized version of this object
		/// </summary>
		/// <returns></returns>
		public  string getSerializedXML()
		{
			string result = "";
			MemoryStream ms = null;
			try
			{
				// Serializes this Config and every child it reaches, then decodes the bytes as
				// UTF-8; createObject expects exactly this text. Each class in that graph carries
				// Serializable, which the formatter needs.
				Soap.SoapFormatter formatter = new Soap.SoapFormatter();							
				ms = new MemoryStream();				
				formatter.Serialize(ms,this);				
				Byte[] buffer = ms.ToArray();
				result =System.Text.Encoding.UTF8.GetString(buffer); 
			}
			catch (Exception e)
			{
				throw (e);
			}
			finally
			{
				if (ms!=null)ms.Close();
			}

			return result;	
		}

		/// <summary>
		/// Writes the same SOAP data as getSerializedXML, but directly to the caller's stream. The
		/// stream is not closed here, so the caller must close it or rewind it before reading.
		/// </summary>
		public void getSerializedBinary(System.IO.Stream stream)
		{
			try
			{
				Soap.SoapFormatter formatter = new Soap.SoapFormatter();							
				formatter.Serialize(stream,this);		

			}
			catch (Exception e)
			{
				throw (e);
			}
			
		}
		#endregion
 
		#region Serialized XML Generators

		/// <summary>
		/// Children are written in a fixed order: settings, source library, approval actions,
		/// declined actions, then stages. The library comes from XmlSerializer with its declaration
		/// omitted, so it can sit inside this element.
		/// </summary>
		public string getXML()
		{	
			StringBuilder sb = new StringBuilder();
			sb.Append("<Configuration>");
			sb.Append(Settings.getXML());
			sb.Append(SourceDocumentLibrary.getXML());
			sb.Append(ApprovalActions.getXML());
			sb.Append(DeclinedActions.getXML());
			sb.Append(Stages.getXML());

			sb.Append("</Configuration>");
			return sb.ToString();
		}

		#endregion

		#region ProcessUserViewXML Generators

		/// <summary>
		/// The document is rebuilt on every read. Each text taken from the configuration passes
		/// through SecurityElement.Escape, so characters such as &lt; and &amp; become entities;
		/// Order and Number are ints and are written as they are. Status starts as pending, action
		/// as none and escalated as 0, and completed is the literal Calculate.
		/// </summary>
		public string ProcessUserViewXML 
		{
			get
			{
				string retValue = "<?xml version=\"1.0\" encoding=\"utf-8\" ?>";
				retValue = retValue+"<processuserviewxml>";
				
				retValue = retValue+"<settings>";
				retValue = retValue+"<name>"+SecurityElement.Escape(Settings.Title)+"</name>";
				retValue = retValue+"<completed>Calculate</completed>";
				retValue = retValue+"<escalated>0</escalated>";	
				retValue = retValue+"<escalatedtimestamp></escalatedtimestamp>";	
				retValue = retValue+"</settings>";

				retValue =  retValue+"<steps>";
				// Stages are visited in list order. Each stage's Number is written as the step
				// number but does not decide the order.
				foreach(Stage currentStage in Stages)
				{
					//stage
					retValue = retValue+"<step number=\""+currentStage.Number+"\" name=\""+SecurityElement.Escape(currentStage.Title)+"\" description=\""+SecurityElement.Escape(currentStage.Description)+"\" escalated=\"0\" escalatedtimestamp=\"\">";

					retValue = retValue+"<hiddenproperties>";
					retValue = retValue+"<property name=\"Type\">"+SecurityElement.Escape(currentStage.Type)+"</property>";
					retValue = retValue+"</hiddenproperties>";

					string endTargetTags = "";

					// Type is compared in lower case, so Serial counts as serial. Any type other
					// than serial or parallel gives a step with no targets.
					switch(currentStage.Type.ToLower())
					{
						// Each destination opens its own targets and target elements without
						// closing them, and the closing pair is added to endTargetTags, so each
						// target nests inside the previous one. For destinations A then B, the
						// output is <targets><target A>…<targets><target
						// B>…</target></targets></target></targets>.
						case("serial"):
							foreach(DestObject currentDestObject in currentStage.DestinationObjects)
							{
								retValue = retValue+"<targets>";

								switch(currentDestObject.Type.ToLower())
								{
									// A user becomes a target with an empty name and one member
									// that carries the user's details and an empty targets
									// element. The target itself holds only the escalation.
									case("user"):
										//user
										retValue = retValue+"<target name=\"\" type=\"user\" description=\""+SecurityElement.Escape(currentDestObject.Instruction)+"\" status=\"pending\" action=\"none\" statuschanged=\"\" actionchanged=\"\" escalated=\"0\" escalatedtimestamp=\"\">";
										retValue = retValue+"<hiddenproperties>";
										// Escalation XML is inserted without escaping because the
										// reflection helper has already escaped its values, so it
										// appears as nested elements.
										retValue = retValue+"<property name=\"Escalation\">"+currentDestObject.Escalation.getXML()+"</property>";
										retValue = retValue+"</hiddenproperties>";
										retValue = retValue+"<members>"; 
										retValue = retValue+"<member name=\""+SecurityElement.Escape(currentDestObject.Name)+"\" status=\"pending\" action=\"none\" comments=\"\" description=\""+SecurityElement.Escape(currentDestObject.Instruction)+"\" statuschanged=\"\" actionchanged=\"\" commentschanged=\"\" escalated=\"0\" escalatedtimestamp=\"\">";
										retValue = retValue+"<hiddenproperties>";
										retValue = retValue+"<property name=\"EmailNotify\">"+SecurityElement.Escape(currentDestObject.emailNotify)+"</property>";
										retValue = retValue+"<property name=\"ADName\">"+SecurityElement.Escape(currentDestObject.ADName)+"</property>";
										retValue = retValue+"<property name=\"Email\">"+SecurityElement.Escape(currentDestObject.email)+"</property>";
										retValue = retValue+"<property name=\"ID\">"+SecurityElement.Escape(currentDestObject.ID)+"</property>";
										retValue = retValue+"<property name=\"Order\">"+currentDestObject.Order+"</property>";
										retValue = retValue+"<property name=\"CN\">"+SecurityElement.Escape(currentDestObject.CN)+"</property>";
										retValue = retValue+"</hiddenproperties>";
										retValue = retValue+"<targets></targets>";
										retValue = retValue+"</member>";
										retValue = retValue+"</members>";
										break;
									// A group becomes a named target with no members. All of its
									// details, including escalation, sit in the target's hidden
									// properties.
									case "group":
										//group
										retValue = retValue+"<target name=\"" + SecurityElement.Escape(currentDestObject.Name) + "\" type=\"group\" description=\"" + SecurityElement.Escape(currentDestObject.Instruction) + "\" status=\"pending\" action=\"none\" statuschanged=\"\" actionchanged=\"\" escalated=\"0\" escalatedtimestamp=\"\">";
										retValue = retValue+"<hiddenproperties>";
										retValue = retValue+"<property name=\"EmailNotify\">"+SecurityElement.Escape(currentDestObject.emailNotify)+"</property>";
										retValue = retValue+"<property name=\"ADName\">"+SecurityElement.Escape(currentDestObject.ADName)+"</property>";
										retValue = retValue+"<property name=\"Email\">"+SecurityElement.Escape(currentDestObject.email)+"</property>";
										retValue = retValue+"<property name=\"ID\">"+SecurityElement.Escape(currentDestObject.ID)+"</property>";
										retValue = retValue+"<property name=\"Order\">"+currentDestObject.Order+"</property>";
										retValue = retValue+"<property name=\"CN\">"+SecurityElement.Escape(currentDestObject.CN)+"</property>";
										retValue = retValue+"<property name=\"Escalation\">"+currentDestObject.Escalation.getXML()+"</property>";
										retValue = retValue+"</hiddenproperties>";
										retValue = retValue+"<members></members>";
										break;
								}

								endTargetTags = endTargetTags + "</target></targets>";
							}
							//close all target tags
							retValue = retValue + endTargetTags;

							break;
						// All destinations become sibling target elements inside one targets
						// element, and each target is closed right after it is written.
						case("parallel"):
							//start a targets tag
							retValue = retValue+"<targets>";

							foreach(DestObject currentDestObject in currentStage.DestinationObjects)
							{
								switch(currentDestObject.Type.ToLower())
								{
									case("user"):
										//user
										retValue = retValue+"<target name=\"\" type=\"user\" description=\""+SecurityElement.Escape(currentDestObject.Instruction)+"\" status=\"pending\" action=\"none\" statuschanged=\"\" actionchanged=\"\" escalated=\"0\" escalatedtimestamp=\"\">";
										retValue = retValue+"<hiddenproperties>";
										retValue = retValue+"<property name=\"Escalation\">"+currentDestObject.Escalation.getXML()+"</property>";
										retValue = retValue+"</hiddenproperties>";
										retValue = retValue+"<members>"; 
										retValue = retValue+"<member name=\""+SecurityElement.Escape(currentDestObject.Name)+"\" status=\"pending\" action=\"none\" comments=\"\" description=\""+SecurityElement.Escape(currentDestObject.Instruction)+"\" statuschanged=\"\" actionchanged=\"\" commentschanged=\"\" escalated=\"0\" escalatedtimestamp=\"\">";
										retValue = retValue+"<hiddenproperties>";
										retValue = retValue+"<property name=\"EmailNotify\">"+SecurityElement.Escape(currentDestObject.emailNotify)+"</property>";
										retValue = retValue+"<property name=\"ADName\">"+SecurityElement.Escape(currentDestObject.ADName)+"</property>";
										retValue = retValue+"<property name=\"Email\">"+SecurityElement.Escape(currentDestObject.email)+"</property>";
										retValue = retValue+"<property name=\"ID\">"+SecurityElement.Escape(currentDestObject.ID)+"</property>";
										retValue = retValue+"<property name=\"Order\">"+currentDestObject.Order+"</property>";
										retValue = retValue+"<property name=\"CN\">"+SecurityElement.Escape(currentDestObject.CN)+"</property>";
										retValue = retValue+"</hiddenproperties>";
										retValue = retValue+"<targets></targets>";
										retValue = retValue+"</member>";
										retValue = retValue+"</members>";
										break;
									case("group"):
										//group
										retValue = retValue+"<target name=\""+SecurityElement.Escape(currentDestObject.Name)+"\" type=\"group\" description=\""+SecurityElement.Escape(currentDestObject.Instruction)+"\" status=\"pending\" action=\"none\" statuschanged=\"\" actionchanged=\"\" escalated=\"0\" escalatedtimestamp=\"\">";
										retValue = retValue+"<hiddenproperties>";
										retValue = retValue+"<property name=\"EmailNotify\">"+SecurityElement.Escape(currentDestObject.emailNotify)+"</property>";
										retValue = retValue+"<property name=\"ADName\">"+SecurityElement.Escape(currentDestObject.ADName)+"</property>";
										retValue = retValue+"<property name=\"Email\">"+SecurityElement.Escape(currentDestObject.email)+"</property>";
										retValue = retValue+"<property name=\"ID\">"+SecurityElement.Escape(currentDestObject.ID)+"</property>";
										retValue = retValue+"<property name=\"Order\">"+currentDestObject.Order+"</property>";
										retValue = retValue+"<property name=\"CN\">"+SecurityElement.Escape(currentDestObject.CN)+"</property>";
										retValue = retValue+"<property name=\"Escalation\">"+currentDestObject.Escalation.getXML()+"</property>";
										retValue = retValue+"</hiddenproperties>";
										retValue = retValue+"<members></members>";
										break;
								}

								retValue = retValue+"</target>";
							}
							//close targets tag
							retValue = retValue+"</targets>";					
							break;
					}
					
					//close the step
					retValue = retValue+"</step>";

				}
				retValue = retValue+"</steps>";

				retValue = retValue+"</processuserviewxml>";


				return retValue;
			} 
		}

		#endregion
	}
}

using System;
using System.Text;
using System.Reflection;
using System.IO;
using System.Threading;
using System.Globalization;
using System.Resources;
using System.Security;
using System.Collections;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters;
using System.Runtime.Serialization.Formatters.Soap;
using System.Xml;


using SourceCode.ProcessFlow2005.Runtime.Exceptions;
using SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable;
using SourceCode.ProcessFlow2005.Runtime.Collections.StepArrayList;
using SourceCode.ProcessFlow2005.Runtime.Collections.MemberArrayList;

namespace SourceCode.ProcessFlow2005.Runtime
{
	/// <summary>
	/// Class that represents a specific process flow in memory, with its steps, completion and escalation status, and its HTML rendering.
	/// </summary>
	[Serializable] public class ProcessFlow
	{
		/// <summary>
		/// This const contains the location of the style sheet for the HTML representation of the process flow.
		/// </summary>

		private const string c_StyleSheetName = "Styles.css";

		/// <summary>
		/// This variable contains the steps of the process flow.
		/// </summary>
		private StepArrayList mSteps;
        /// <summary>
        /// This variable contains the <b>read-only</b> name of the process flow.
        /// </summary>
        private string mName;
		/// <summary>
		/// This variable contains the <b>read-only</b> completed status of the process flow.
		/// </summary>
		private byte mCompleted;
		/// <summary>
		/// This variable contains a reference to the step that is current, or null.
		/// </summary>
		private Step mCurrentStep;
		/// <summary>
		/// This variable indicates whether the property grid display should be rendered.
		/// </summary>
		private bool mRenderPropertyGridHeading;
		private int mEscalated;
		private System.DateTime mEscalatedTimeStamp;

		[NonSerialized] internal static ResourceManager mResourceManager;
		[NonSerialized] internal static CultureInfo mCultureInfo;

		/// <summary>
		/// Returns the name of the process flow.
		/// </summary>
		public string Name 
		{
			get 
			{
				return mName;
			}
		}

		/// <summary>
		/// Returns the steps for the process flow.
		/// </summary>
		public StepArrayList Steps 
		{
			get 
			{
				return this.mSteps;
			}
		}

		/// <summary>
		/// Returns the current of escalation status for the process flow.
		/// </summary>
		public int Escalated
		{
			get
			{
				return mEscalated;
			}
		}

		/// <summary>
		/// This method takes the XML based serialized object and rebuilds it back into the object model, and returns the object.
		/// </summary>
		/// <param name="XML">XML based string of serialized object data</param>
		/// <returns>ProcessFlow object instance.</returns>
		public static ProcessFlow CreateObject(string XML) 
		{
			// convert the string to a byte stream...
			byte[] baBuffer = System.Text.Encoding.UTF8.GetBytes(XML);

			// create memory stream...
			MemoryStream objMemoryStream = new MemoryStream(baBuffer);

			ProcessFlow objProcessFlow = null;
			try 
			{
				// format the deserialized object as soap...
				SoapFormatter objFormatter = new SoapFormatter();
				objFormatter.SurrogateSelector = DateTimeSurrogate.Selector();
				objFormatter.Binder = new SoapTypeBinder();

				// set result...
				objProcessFlow = (ProcessFlow) objFormatter.Deserialize(objMemoryStream);

				objProcessFlow.SetCulture(); 
			} 
			catch (Exception objException) 
			{
				// rethrow...
				throw objException;
			}
			finally 
			{
				// close the stream...
				if (objMemoryStream != null) 
				{
					objMemoryStream.Close();
				}
			}

			return objProcessFlow;
		}

		private void SetCulture() 
		{

			if (mResourceManager == null) 
			{
				mResourceManager = new ResourceManager("SourceCode.ProcessFlow2005.Runtime.Resources.ProcessFlow2005", typeof(ProcessFlow).Assembly);
			}
			if (mCultureInfo == null) 
			{
				mCultureInfo = Thread.CurrentThread.CurrentCulture;
			}
		}

		/// <summary>
		/// This method converts the object and any objects it holds, into SOAP formatted XML.
		/// </summary>
		/// <returns>String containing serialized object.</returns>
		public string GetSerializedXML() 
		{
			// variable...
			string strXML = "";
			MemoryStream objMemoryStream = null;

			try 
			{
				// format object as soap...
				SoapFormatter objFormatter = new SoapFormatter();
				objMemoryStream = new MemoryStream();
				objFormatter.Serialize(objMemoryStream, this);
				byte[] baBuffer = objMemoryStream.ToArray();
				strXML = System.Text.Encoding.UTF8.GetString(baBuffer);
			} 
			catch (Exception objException) 
			{
				// rethrow...
				throw objException;
			}
			finally 
			{
				// close the stream...
				if (objMemoryStream != null) 
					objMemoryStream.Close();
			}

			return strXML;
		}

		/// <summary>
		/// This variable holds the document library / folder name shown in the site header.
		/// </summary>
		public string DocLibName = "";
		/// <summary>
		/// This variable holds the workflow title shown in the rendered view.
		/// </summary>
		public string WFTitle = "";

        /// <summary>
        /// Constructor that creates a new process flow instance given the required input parameters.
        /// </summary>
        /// <param name="Name">string - name of the process flow - the name of the business process that this diagram represents.</param>
        /// <param name="Completed">byte - completed (in percentages) - must be 0 - 100, inclusive.</param>
        public ProcessFlow(string Name, byte Completed) 
		{

			SetCulture();
			mSteps = new StepArrayList();

			// assert
			if (Name.Trim().Length == 0) 
			{
				throw new InvalidParameterException("Unable to create a new ProcessFlow instance - the 'Name' property contains an invalid value.");
			}

			if (Completed < 0 || Completed > 100) 
			{
				throw new InvalidParameterException("Unable to create a new ProcessFlow instance - the 'Completed' property contains an invalid value (must be between 0 and 100, inclusive).");
			}

			this.mCompleted = Completed;
            this.mName = Name;
			this.mCurrentStep = null;
			this.mEscalated = 0;
			this.mEscalatedTimeStamp = System.DateTime.MinValue;
		}

		/// <summary>
		/// Constructor that receives either the path to the process flow data file, or the actual content that makes up the process flow data file - 
		/// and then constructs the ProcessFlow instance.
		/// </summary>
		/// <param name="Data"></param>
		/// <param name="FromFile"></param>
		public ProcessFlow(string Data, bool FromFile) 
		{
			SetCulture();
			bool blnCalculate = false;

			// create the input source document...
			XmlDocument objXmlDocument = new XmlDocument();
			objXmlDocument.XmlResolver = null;

			// load the input source document...
			if (FromFile) 
			{
				if (!File.Exists(Data)) 
				{
					throw new ProcessFlow2005Exception("The specified process flow data file \"" + Data + "\" can not be found.");
				}
				objXmlDocument.Load(Data);
			} 
			else 
			{
				objXmlDocument.LoadXml(Data);
			}

			// basic processing - setup...
			if (objXmlDocument.DocumentElement == null) 
			{
				throw new ProcessFlow2005Exception("The specified process flow data file doesn't contain a root element.");
			}

			if (objXmlDocument.DocumentElement.SelectSingleNode("settings") == null) 
			{
				throw new ProcessFlow2005Exception("The specified process flow data file doesn't contain a settings node.");
			}

			// new array list for process flow steps...
			this.mSteps = new StepArrayList();

			// the settings node must contain name, escalated, and escalatedtimestamp...
			if (objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("name") == null) 
			{
				throw new ProcessFlow2005Exception("The specified process flow data file doesn't contain a settings.name node.");
			}

			if (objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("escalated") == null) 
			{
				throw new MissingAttributeException("The specified process flow data file doesn't contain a settings.escalated node.");
			}

			if (objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("escalatedtimestamp") == null) 
			{
				throw new MissingAttributeException("The specified process flow data file doesn't contain a settings.escalatedtimestamp node.");
			}

            // name...
            this.mName = objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("name").InnerText;

            // assert - name
            if (this.mName == null || this.mName.Trim().Length == 0) 
			{
				throw new InvalidNodeException("Unable to create a new ProcessFlow instance - the 'name' node contains an invalid value.");
			}

			// completed...
			try 
			{
				// completed...
				if (objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("completed").InnerText.ToLower() != "calculate")
				{
					this.mCompleted = System.Byte.Parse(objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("completed").InnerText);

					// assert
					if ((this.mCompleted < 0) | (this.mCompleted > 100)) 
					{
						throw new InvalidNodeException("Unable to create a new ProcessFlow instance - the 'Completed' node contains an invalid value (must be between 0 and 100, inclusive).");
					}
				} 
				else 
				{
					blnCalculate = true;
				}
			} 
			catch 
			{
				// assert
				if ((this.mCompleted < 0) | (this.mCompleted > 100)) 
				{
					throw new InvalidNodeException("Unable to create a new ProcessFlow instance - the 'Completed' node contains an invalid value (must be between 0 and 100, inclusive).");
				}
			}

			// escalated...
			try 
			{
				if (objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("escalated").InnerText.Trim().Length > 0) 
				{
					mEscalated = int.Parse(objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("escalated").InnerText);
				} 
				else
				{
					mEscalated = 0;
				}
			} 
			catch 
			{
				throw new InvalidNodeException("Unable to instantiate a new ProcessFlow instance - the 'escalated' node contains an invalid value (it must be a positive integer).");
			}

			// escalated timestamp...
			try 
			{
				if (objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("escalatedtimestamp").InnerText.Trim().Length > 0) 
				{
					mEscalatedTimeStamp = System.DateTime.Parse(objXmlDocument.DocumentElement.SelectSingleNode("settings").SelectSingleNode("escalatedtimestamp").InnerText);
				} 
				else 
				{
					mEscalatedTimeStamp = System.DateTime.MinValue;
				}
			} 
			catch 
			{
				throw new InvalidNodeException("Unable to instantiate a new ProcessFlow instance - the 'escalated' node contains an invalid value.");
			}

			// steps...
			if (objXmlDocument.DocumentElement.SelectSingleNode("steps") == null) 
			{
				throw new ProcessFlow2005Exception("The specified process flow data file doesn't contain a steps node.");
			}
			foreach (XmlNode objXmlNode in objXmlDocument.DocumentElement.SelectSingleNode("steps").SelectNodes("step")) 
			{
				this.Steps.Add(new Step(objXmlNode));
			}

			// current step...
			this.mCurrentStep = null;

			// calculate?
			if (blnCalculate) 
			{
				// calculate...
				int totalTargets = 0;
				int pendingTargets = 0;

				foreach(Step S in this.mSteps) 
				{
					S.CalculateCompleted(ref totalTargets, ref pendingTargets);
				}

				double d = ((double) pendingTargets / (double) totalTargets) * 100;
				if (totalTargets > 0) this.mCompleted = System.Convert.ToByte(100 - System.Convert.ToByte(d));
			}
		}
	
		/// <summary>
		/// Returns and sets the current step in this process flow instance.
		/// </summary>
		public Step CurrentStep 
		{
			get 
			{
				return this.mCurrentStep;
			}
			set 
			{
				this.mCurrentStep = value;
			}
		}

		/// <summary>
		/// Function that adds a new step to the process flow.
		/// </summary>
		/// <param name="Name">string - the name of the new step.</param>
		/// <param name="Description">string - the description of the new step.</param>
        /// <param name="Number">ulong - the number of the new step.</param>
        /// <returns>Step: the newly added step.</returns>
        public Step AddStep(string Name, string Description, ulong Number) 
		{

			// assert - duplicate step number...
			foreach(Step S in this.mSteps) 
			{
                if (S.Number == Number) 
				{
                    throw new ProcessFlow2005Exception("Unable to add new step - the number already exists.");
				}
			}

            Step objStep = new Step(Name, Description, Number);

            this.mSteps.Add(objStep);

			return objStep;
		}

		/// <summary>
		/// This overloaded function adds an already instantiated step to the collection of steps in this process flow instance.
		/// </summary>
		/// <param name="NewStep">Step - the step.</param>
		public void AddStep(Step NewStep) 
		{
            // assert
            if (NewStep == null)
            {
                throw new InvalidParameterException("Unable to add the new step to the array - can not add null objects.");
            }
            
            this.mSteps.Add(NewStep);
		}

		/// <summary>
		/// This function converts the system objects into the required XML format.
		/// </summary>
		/// <returns>string</returns>
		public string ToXML() 
		{
			string tmpXML = "<processflow>";

			tmpXML = tmpXML + "<settings>";

			// name...
			tmpXML += "<name>" + SecurityElement.Escape(this.mName) + "</name>";

			// completed...
			tmpXML = tmpXML + "<completed>" + mCompleted + "</completed>";

			// escalated...
			tmpXML = tmpXML + "<escalated>" + mEscalated.ToString() + "</escalated>";

			// escalated time stamp...
			tmpXML = tmpXML + "<escalatedtimestamp>" + this.mEscalatedTimeStamp.ToString("s", CultureInfo.InvariantCulture) + "</escalatedtimestamp>";

			tmpXML += "</settings>";

			tmpXML += "<steps>";
			foreach (Step S in this.mSteps) 
			{
				tmpXML += S.ToXML();
			}

			tmpXML += "</steps>";
			tmpXML += "</processflow>";

			return tmpXML;
		}

		/// <summary>
		/// Returns the time stamp that form the escalation date and time
		/// </summary>
		public System.DateTime EscalatedTimeStamp 
		{
			get 
			{
				return mEscalatedTimeStamp;
			}
		}

		/// <summary>
		///  Increases the <see cref="mEscalated"/> member
		/// </summary>
		public void Escalate() 
		{
			mEscalated += 1;
			mEscalatedTimeStamp = DateTime.Now;
		}

		/// <summary>
		///  Render the properties HTML for a specific property row...
		/// </summary>
		/// <param name="Settings">PropertyGridSettings</param>
		/// <param name="RowDetails">PropertyRow</param>
		/// <returns></returns>
        private string GetMemberPropertyHTML(PropertyGridSettings Settings, PropertyRow RowDetails) 
		{
            // display if there is something to display
			if (RowDetails.MainValue.Trim().Length > 0) 
			{
				string strOut = GetMemberPropertyTemplate().Replace("[*PROPERTYDETAILSID*]", Guid.NewGuid().ToString().Replace("-", "").Replace("{", "").Replace("}", "")).Replace("[*NUMBEROFPROPERTIES*]", Settings.Settings.Count.ToString());

				// value block...
				string strValueBlock = TemplateHelper.GetBlock("VALUE BLOCK", strOut);

				// repeat another 'cell'....
				string strValueCells = "";

				// property values...
				int i = 0;

				foreach (string objProperty in RowDetails.Values) 
				{
					i++;
					if (i > 1) 
					{
						strValueCells += strValueBlock.Replace("[*VALUE*]", SecurityElement.Escape(objProperty) + "&nbsp;");
					} 
					else 
					{
						strOut = strOut.Replace("[*VALUE1*]", SecurityElement.Escape(objProperty) + "&nbsp;");
					}
				}

				strOut = TemplateHelper.ReplaceBlock("VALUE BLOCK", strValueCells, strOut);

				// expand details...
				strOut = strOut.Replace("[*EXPANDIMAGE*]", "images\\GroupExpand-plus.gif");
				strOut = strOut.Replace("[*EXPANDHEADER*]", Settings.ExpandHeadingName);
				strOut = strOut.Replace("[*EXPANDDETAILS*]", SecurityElement.Escape(RowDetails.MainValue));
				strOut = strOut.Replace("[*EXPANDWIDTH*]", (100 * Settings.Settings.Count - 20).ToString());

				return strOut;
			}

			return "";
		}

		/// <summary>
		/// This function handles rendering the step properties within the property grid.
		/// </summary>
		/// <returns>String - HTML-based string-format.</returns>
        private string GetStepPropertyHTML(PropertyGridSettings Settings)
        {
            string strOutHTML = "";

            foreach (Step S in this.mSteps)
            {
                // load the default template for step properties...
                string propertyTemplateForStep = GetPropertyTemplateForStep();
                string strOut;

                // replace the step names accordingly...
                strOut = propertyTemplateForStep.Replace("[*STEPNAME*]", SecurityElement.Escape(S.Name));

                // replace the id of the step...
                strOut = strOut.Replace("[*STEPID*]", Guid.NewGuid().ToString().Replace("-", "").Replace("{", "").Replace("}", "")).Replace("[*EXPANDIMAGE*]", "images\\GroupExpand-plus.gif");

                string strTargetRows = "";

                // get the headings...
                string propertyHeadingTemplate = GetPropertyHeadingTemplate();

                string strHeadingBlock = TemplateHelper.GetBlock("HEADING BLOCK", propertyHeadingTemplate);
                string strHeadings = "";

                // build and show the heading...
                foreach (StringStringEntry objEntry in Settings.Settings)
                {
                    strHeadings += strHeadingBlock.Replace("[*VALUE*]", objEntry.Key);
                }
                strOut = strOut.Replace("[*TARGETHEADING*]", strHeadings);
                foreach (PropertyRow objPropertyRow in (ArrayList)Settings.ReturnValuesByStep[S.Guid])
                {
                    strTargetRows += GetMemberPropertyHTML(Settings, objPropertyRow);
                }

                if (strTargetRows.Trim().Length > 0)
                {
                    strOutHTML += strOut.Replace("[*STEPTARGETS*]", strTargetRows);
                }
            }
            return strOutHTML;
        }
	
		public string RenderProcessViewPropertyGrid(PropertyGridSettings Settings) 
		{
			
			this.SetCulture();

			// sort all our details first before we use them.
			foreach(Step S in this.mSteps) 
			{
				S.CollectPropertyRows(Settings);

				((ArrayList) Settings.ReturnValuesByStep[S.Guid]).Sort(new PropertyRow.SortBy(Settings.SortFieldIndex, Settings.SortType));
			}

			string strOut = "<script language=\"jscript\">" + GetScriptTemplate() + "</script>";

			//# load the default template...
			strOut += GetPropertyTemplate();

			//# block heading...
			string strHeadingBlock = TemplateHelper.GetBlock("BLOCK HEADING", strOut);
			if (mRenderPropertyGridHeading) 
			{
				strOut = TemplateHelper.ReplaceBlock("BLOCK HEADING", strHeadingBlock, strOut);
			} 
			else 
			{
				strOut = TemplateHelper.ReplaceBlock("BLOCK HEADING", "", strOut);
			}

			//# get the step properties...
			string strStepProperties = GetStepPropertyHTML(Settings);

			strOut = strOut.Replace("[*STEPS*]", strStepProperties).Replace("[*NAME*]", Settings.Name);

			return GetStyles(strOut);
		}

        /// <summary>
        /// This function recalculates the completed percentage of the entire process flow, when called.
        /// </summary>
        public void RecalculateCompleted()
        {
            int totalTargets = 0;
            int pendingTargets = 0;
            foreach (Step S in this.mSteps)
            {
                S.CalculateCompleted(ref totalTargets, ref pendingTargets);
            }
            
            double d = ((double)pendingTargets / (double)totalTargets) * 100;
            if (totalTargets > 0) this.mCompleted = System.Convert.ToByte(100 - System.Convert.ToByte(d));
        }
        

		public string RenderProcessViewPropertyHTMLDocument(PropertyGridSettings Settings) 
		{

			this.SetCulture();

			// sort all our details first before we use them.
			foreach (Step S in this.mSteps) 
			{
				S.CollectPropertyRows(Settings);
				((ArrayList) Settings.ReturnValuesByStep[S.Guid]).Sort(new PropertyRow.SortBy(Settings.SortFieldIndex, Settings.SortType));
			}

			string strOut = "<html><head><LINK href=\"Styles.css\" type=\"text/css\" rel=\"stylesheet\"></head><body><script language=\"jscript\">" + GetScriptTemplate() + "</script>";

			// load the default template...
			strOut += GetPropertyTemplate();

			// block heading...
			string strHeadingBlock = TemplateHelper.GetBlock("BLOCK HEADING", strOut);
			if (mRenderPropertyGridHeading) 
			{
				strOut = TemplateHelper.ReplaceBlock("BLOCK HEADING", strHeadingBlock, strOut);
			} 
			else 
			{
				strOut = TemplateHelper.ReplaceBlock("BLOCK HEADING", "", strOut);
			}
			
			// get the step properties...
			string strStepProperties = GetStepPropertyHTML(Settings);
			strOut = strOut.Replace("[*STEPS*]", strStepProperties).Replace("[*NAME*]", Settings.Name);
				
			return GetStyles(strOut) + "</body></html>";
		}

		public string RenderProcessViewHTMLDocument() 
		{

			this.SetCulture();

			string strOut = "<html><head><LINK href=\"Styles.css\" type=\"text/css\" rel=\"stylesheet\"></head><body>" + RenderProcessViewHTML() + "</body></html>";

			return strOut;
		}

		public string RenderProcessViewHTML() 
		{

			this.SetCulture();

			string strOut = "<script language=\"jscript\">" + GetScriptTemplate() + "</script>" + GetTemplate();

			//# block heading...
			string strEscalatedBlock;
			strOut = strOut.Replace("[*S_SITEHEADER*]", SecurityElement.Escape(DocLibName));
			strOut = strOut.Replace("[*S_WORKFLOWNAME*]", SecurityElement.Escape(WFTitle));

			if (Runtime) 
			{
				// show progress too

				// block start... (an empty bar shows 1%; the stored value stays as it is)
				byte bCompleted = mCompleted;
				if (bCompleted == 0) 
				{
					bCompleted = 1;
				}

				strOut = strOut.Replace("[*COMPLETED*]", bCompleted.ToString());

				if (bCompleted > 0) 
				{
					strOut = strOut.Replace("[*COMPLETED2*]", bCompleted + "%");
				}

				if (mCompleted >= 100) 
				{
					strOut = TemplateHelper.ReplaceBlock("COMPLETE REPEAT", "", strOut);
				} 
				else 
				{
					strOut = strOut.Replace("[*BEGIN COMPLETE REPEAT*]", "");
					strOut = strOut.Replace("[*END COMPLETE REPEAT*]", "");
				}
			} 
			//# escalated block...
			string strBlock = TemplateHelper.GetBlock("ESCALATED BLOCK", strOut);
			if (mEscalated > 0) 
			{
				strEscalatedBlock = strBlock.Replace("[*MEMBERESCALATEDICON*]", "images\\escalated.gif");
				strOut = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", strEscalatedBlock, strOut);
				strOut = strOut.Replace("[*TOOLTIP_ESCALATED*]", mResourceManager.GetString("s_TOOLTIP_ESCALATED", mCultureInfo).Replace("[**]", mEscalated.ToString()));
			} 
			else 
			{
				strOut = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", "", strOut);
			}

			int iStart = strOut.IndexOf("[*BLOCK BEGIN*]");
			int iEnd = strOut.IndexOf("[*BLOCK END*]");

			string strStepBlock = strOut.Substring(iStart + 15, iEnd - iStart - 15);
			string strSteps = "";
			
			foreach (Step S in this.Steps)
			{
				strSteps += strStepBlock.Replace("[*STEP*]", S.GetHTML(mResourceManager, mCultureInfo));
			}

			strOut = strOut.Replace("[*BLOCK BEGIN*]" + strStepBlock + "[*BLOCK END*]", strSteps);

			return GetStyles(strOut);
		}

		/// <summary>
		/// Return a Step object given the specified guid.
		/// </summary>
		/// <param name="Guid">The guid that represents the step object being searched for.</param>
		/// <returns>Step</returns>
		public Step FindStep(string Guid) 
		{
			foreach (Step S in this.mSteps) 
			{
				if (S.Guid == Guid) 
				{
					return S;
				}
			}
			return null;
		}

		/// <summary>
		/// Return a Target object given the specified guid.
		/// </summary>
		/// <param name="Guid">The guid that represents the target object being searched for.</param>
		/// <returns>Target</returns>
		public Target FindTarget(string Guid) 
		{
			foreach (Step S in this.mSteps) 
			{
				Target tmpTarget = S.FindTarget(Guid);
				if (tmpTarget != null) 
				{
					return tmpTarget;
				}
			}
			return null;
		}

		/// <summary>
		/// Return a Member object given the specified guid.
		/// </summary>
		/// <param name="Guid">The guid that represents the member object being searched for.</param>
		/// <returns>Member</returns>
		public Member FindMember(string Guid) 
		{
			foreach (Step S in this.mSteps) 
			{
				Member tmpMember = S.FindMember(Guid);
				if (tmpMember != null) 
				{
					return tmpMember;
				}
			}
			return null;
		}

		/// <summary>
		/// Return a MemberArrayList of ProcessFlow2005.Runtime.Member objects.
		/// </summary>
		/// <returns>MemberArrayList</returns>
		public MemberArrayList FindMembers(Statuses WithStatus) 
		{
			MemberArrayList objMemberArrayList = new MemberArrayList();

			foreach (Step S in this.mSteps) 
			{
				S.FindMembers(WithStatus, ref objMemberArrayList);
			}

			return objMemberArrayList;
		}

		/// <summary>
		/// This private function returns the main HTML template.
		/// </summary>
		/// <returns>string</returns>
		private string GetTemplate() 
		{
			// setup...
			Assembly sourceAssembly = this.GetType().Assembly;
			Stream templateStream = null;
			if (Runtime ) 
			{
				templateStream = sourceAssembly.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.Document.htm");
			} 
			else 
			{
				templateStream = sourceAssembly.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.DocumentNoProgress.htm");
			}

			byte[] buffer = new byte[templateStream.Length];
			templateStream.Read(buffer, 0, (int) templateStream.Length);
			templateStream.Close();
			return System.Text.Encoding.ASCII.GetString(buffer);
		}

		/// <summary>
		/// This private method returns the property page template.
		/// </summary>
		/// <returns>String</returns>
		private string GetPropertyTemplate() 
		{
			// setup...
			Assembly sourceAssembly = this.GetType().Assembly;
			Stream templateStream = sourceAssembly.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.PropertyDocument.htm");
			byte[] buffer = new byte[templateStream.Length];
			templateStream.Read(buffer, 0, (int) templateStream.Length);
			templateStream.Close();
			return System.Text.Encoding.ASCII.GetString(buffer);
		}

		/// <summary>
		/// This private method returns the script template.
		/// </summary>
		/// <returns>String</returns>
		private string GetScriptTemplate() 
		{
			// setup...
			Assembly sourceAssembly = this.GetType().Assembly;
			Stream templateStream = sourceAssembly.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Scripts.js");
			byte[] buffer = new byte[templateStream.Length];
			templateStream.Read(buffer, 0, (int) templateStream.Length);
			templateStream.Close();
			return System.Text.Encoding.ASCII.GetString(buffer);
		}

		/// <summary>
		/// This private method returns the member property template.
		/// </summary>
		/// <returns>String</returns>
		private string GetMemberPropertyTemplate() 
		{
			// setup...
			Assembly sourceAssembly = this.GetType().Assembly;
			Stream templateStream = sourceAssembly.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.MemberProperty.htm");
			byte[] buffer = new byte[templateStream.Length];
			templateStream.Read(buffer, 0, (int) templateStream.Length);
			templateStream.Close();
			return System.Text.Encoding.ASCII.GetString(buffer);
		}

		/// <summary>
		/// This private method returns the step property template.
		/// </summary>
		/// <returns>String</returns>
		private string GetPropertyTemplateForStep() 
		{
			// setup...
			Assembly sourceAssembly = this.GetType().Assembly;
			Stream templateStream = sourceAssembly.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.StepProperty.htm");
			byte[] buffer = new byte[templateStream.Length];
			templateStream.Read(buffer, 0, (int) templateStream.Length);
			templateStream.Close();
			return System.Text.Encoding.ASCII.GetString(buffer);
		}

		/// <summary>
		/// This private method returns the property heading template.
		/// </summary>
		/// <returns>String</returns>
		private string GetPropertyHeadingTemplate() 
		{
			// setup...
			Assembly sourceAssembly = this.GetType().Assembly;
			Stream templateStream = sourceAssembly.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.PropertyHeading.htm");
			byte[] buffer = new byte[templateStream.Length];
			templateStream.Read(buffer, 0, (int) templateStream.Length);
			templateStream.Close();
			return System.Text.Encoding.ASCII.GetString(buffer);
		}


		/// <summary>
		/// This property tells if the heading of the property grid should be rendered
		/// </summary>
		public bool RenderPropertyGridHeading 
		{
			get 
			{
				return mRenderPropertyGridHeading;
			}
			set 
			{
				mRenderPropertyGridHeading = value;
			}
		}

		/// <summary>
		/// Gets and sets the process completion percentage...
		/// </summary>
		public byte Completed
		{
			get
			{
				return this.mCompleted;
			}
			set
			{
                if (value > 100 || value < 0)
                {
                    throw new InvalidValueException("The new value specified for the 'completed' property is invalid - only integer values between 0 and 100 (including) is acceptable.");
                }

                this.mCompleted = value;
			}
		}

		private string GetStyles(string Document)
		{
			return Document.Replace("[*PF2005-Heading*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-Heading"]).Replace("[*PF2005-Completed*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-Completed"]).Replace("[*PF2005-Legend*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-Legend"]).Replace("[*PF2005-StepHeading-Table*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-StepHeading-Table"]).Replace("[*PF2005-StepHeading-Font*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-StepHeading-Font"]).Replace("[*PF2005-StepDescription-Font*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-StepDescription-Font"]).Replace("[*PF2005-TargetName*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-TargetName"]).Replace("[*PF2005-Properties-Heading-Cell*]", "PF2005-Properties.Heading-Cell").Replace("[*PF2005-Properties-Heading-Font*]", "PF2005-Properties.Heading-Font").Replace("[*PF2005-Properties-Data-Cell*]", "PF2005-Properties-Data-Cell").Replace("[*PF2005-Properties-Data-Font*]", "PF2005-Properties-Data-Font").Replace("[*PF2005-Properties-Table*]", "PF2005-Properties-Table").Replace("[*PF2005-MemberName*]", System.Configuration.ConfigurationSettings.AppSettings["CALRELIO.ProcessFlow2005.StyleSheeClass.PF2005-MemberName"]).Replace("[*PF2005-Completed-Background*]", "PF2005-Completed-Background").Replace("[*S_HEADING*]", mResourceManager.GetString("s_ProcessFlow", mCultureInfo)).Replace("[*S_COMPLETED*]", mResourceManager.GetString("s_completed", mCultureInfo)).Replace("[*S_LEGEND*]", mResourceManager.GetString("s_Legend", mCultureInfo)).Replace("[*S_LEGEND_Current*]", mResourceManager.GetString("s_Legend_Current", mCultureInfo)).Replace("[*S_LEGEND_Current_Forward*]", mResourceManager.GetString("s_Legend_Current_Forward", mCultureInfo)).Replace("[*S_LEGEND_Current_Redirect*]", mResourceManager.GetString("s_Legend_Current_Redirect", mCultureInfo)).Replace("[*S_LEGEND_Pending*]", mResourceManager.GetString("s_Legend_Pending", mCultureInfo)).Replace("[*S_LEGEND_Complete*]", mResourceManager.GetString("s_Legend_Complete", mCultureInfo)).Replace("[*S_LEGEND_Complete_Forward*]", mResourceManager.GetString("s_Legend_Complete_Forward", mCultureInfo)).Replace("[*S_LEGEND_Complete_Redirect*]", mResourceManager.GetString("s_Legend_Complete_Redirect", mCultureInfo)).Replace("[*S_LEGEND_Approved*]", mResourceManager.GetString("s_Legend_Approved", mCultureInfo)).Replace("[*S_LEGEND_Declined*]", mResourceManager.GetString("s_Legend_Declined", mCultureInfo)).Replace("[*S_LEGEND_Edited*]", mResourceManager.GetString("s_Legend_Edited", mCultureInfo)).Replace("[*S_LEGEND_Details*]", mResourceManager.GetString("s_Legend_Details", mCultureInfo)).Replace("[*S_INSTRUCTIONS*]", mResourceManager.GetString("s_Instructions", mCultureInfo)).Replace("[*S_COMMENTS*]", mResourceManager.GetString("s_Comments", mCultureInfo));
        }
		public static bool Runtime;


	}

	public class PropertyGridSettings 
	{

		private StringStringHashtable mSettings;
		private ArrayList mSettingsOrder;

		private string mExpandHeadingName;
		private string mExpandPropertyName;
		private string mName;

		// This hashtable stores a Step guid and a sorted arraylist of lists for Member names
		private Hashtable mReturnValuesByStep;

		public PropertyGridSettings(string Name, string ExpandHeadingName, string ExpandPropertyName) 
		{
			mSortFieldIndex = 0;
			mSortType = PropertyRow.SortByType.String;

			mName = Name;
			mExpandHeadingName = ExpandHeadingName;
			mExpandPropertyName = ExpandPropertyName;
			
			mSettings = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
			mReturnValuesByStep = new Hashtable();

			mSettingsOrder = new ArrayList();
		}

		public PropertyGridSettings AddHeading(string HeadingName, string PropertyName) 
		{
			this.mSettings.Add(HeadingName, PropertyName);
			this.mSettingsOrder.Add(HeadingName);

			// Note - "fluent" type interface for code to easily add headings
			return this;
		}

		private int mSortFieldIndex;
		private PropertyRow.SortByType mSortType;
		public void SetSortDetails(int FieldIndex, PropertyRow.SortByType Type) 
		{
			mSortFieldIndex = FieldIndex;
			mSortType = Type;
		}

		internal int SortFieldIndex 
		{
			get 
			{
				return mSortFieldIndex;
			}
		}

		internal PropertyRow.SortByType SortType 
		{
			get 
			{
				return mSortType;
			}
		}

		internal Hashtable ReturnValuesByStep 
		{
			get 
			{
				return mReturnValuesByStep;
			}
		}

		internal string Name 
		{
			get 
			{
				return mName;
			}
		}

		internal ArrayList Settings 
		{
			get 
			{
				ArrayList theSettings = new ArrayList();

				foreach (string theheading in mSettingsOrder) 
				{
					StringStringEntry objProperty = new StringStringEntry(theheading, mSettings[theheading]);
					theSettings.Add(objProperty);
				}

				return theSettings;
			}
		}

		internal string ExpandHeadingName 
		{
			get 
			{
				return mExpandHeadingName;
			}
		}

		internal string ExpandPropertyName 
		{
			get 
			{
				return mExpandPropertyName;
			}
		}
	}

	public class PropertyRow 
	{
		public enum SortByType 
		{
			String = 1,
			Date = 2,
		}

		internal class SortBy : IComparer 
		{

			private int mSortByProperty;
			private SortByType mSortByType;

			public SortBy(int Property, SortByType Type) 
			{
				mSortByProperty = Property;
				mSortByType = Type;
			}

			public int Compare(object x, object y) 
			{
				PropertyRow r1 = (PropertyRow) x;
				PropertyRow r2 = (PropertyRow) y;
				switch (mSortByType) 
				{
					case PropertyRow.SortByType.Date:
						return System.DateTime.Compare(System.DateTime.Parse((string)r1.Values[mSortByProperty]), System.DateTime.Parse((string)r2.Values[mSortByProperty]));
					case PropertyRow.SortByType.String:
						return String.Compare((string)r1.Values[mSortByProperty], (string)r2.Values[mSortByProperty]);
					default:
						return 0;
				}
			}
		}

		private ArrayList mValues;

		private string mMainValue;
		private System.DateTime mSortDateTime;

		public PropertyRow(System.DateTime DT) 
		{
			mSortDateTime = DT;
			mValues = new ArrayList();
		}

		public string MainValue 
		{
			get 
			{
				return mMainValue;
			}
			set 
			{
				mMainValue = value;
			}
		}

		public void AddValue(string Value) 
		{
			mValues.Add(Value);
		}

		internal System.DateTime SortDateTime 
		{
			get 
			{
				return mSortDateTime;
			}
		}

		internal ArrayList Values 
		{
			get 
			{
				return mValues;
			}
		}

	}
}

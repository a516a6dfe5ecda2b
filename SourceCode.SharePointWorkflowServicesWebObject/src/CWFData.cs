/*
 * Carries the wizard's state between panels: the current and previous page, the action, escalation
 * and stage being edited, a string state bag, and the workflow Config.
 */
using System;
using System.Collections.Specialized;
using SourceCode.SharePoint.HelperClasses;
using SourceCode.ProcessFlow2005.Runtime;

using SourceCode.SharePointWorkflowServices2005.ConfigObject;

namespace SourceCode.SharePointWorkflowServicesWebObject
{
	[Serializable()]
	public class CWFData
	{
		public string ucPage;
		public string ucBackPage;
		public SourceCode.SharePointWorkflowServices2005.ConfigObject.Action currentAction;
		public Escalation currentEscalation;
		public int currentStage;
		public NameValueCollection myState;

		public ProcessFlow PF;


		private Config _WFConfig;
		public Config WFConfig
		{
			get
			{
				// The getter never returns null because it builds a new Config on first read;
				// storing null through the setter makes the next read build a fresh one.
				if (_WFConfig == null) 
				{
					_WFConfig = new Config();
				} 
				return _WFConfig;
			}
			set { _WFConfig = value; }
		}

		public CWFData()
		{
			// Default page/
			ucPage = "";
			
			// Breadcrumb sell.  
			myState = new NameValueCollection();
		}
	}
}

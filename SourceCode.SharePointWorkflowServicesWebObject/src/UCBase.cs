using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;

using System.Resources;
using System.Globalization;

using SourceCode.SharePointWorkflowServices2005.ConfigObject;
using SourceCode.SharePoint.HelperClasses;
using SourceCode.ProcessFlow2005.Runtime;

using SourceCode.SharePoint;

namespace SourceCode.SharePointWorkflowServicesWebObject
{
	/// <summary>
	/// Base for wizard panel controls; the host page must hook MoveNext and SaveState before the
	/// navigation helpers run, or they throw a NullReferenceException. InitPageTitle may stay unhooked.
	/// </summary>
	public class UCBase : UserControl
	{
		// Defined SP Objects
		public SPSite spServer;
		public SPList spList;
		public SPWeb spWeb;
		public SPFolder spFolder;
		public Array permissionsList;

		// Event Log Errors IDs
		public enum eventLogErrors : int 
		{
			FailedToGetDocumentLibrarysFromSite = 1,
			FailedToLoadActionsXML = 2,
		}

		// Pass on Selected File from DocumentStatus.ascx
		public File SelectedFile;
		public FileCollection AttachedFiles;
		public ResourceManager ConfigWFRM;
		public CultureInfo ci;
		
		// Store the control data coming in
		public CWFData ucCWFData;

		public SourceCode.SharePointWorkflowServices2005.ConfigObject.ActionsCollection Actions;
		public string[] WorkFlowType = new string[] {"WorkflowType1","WorkflowType2"};
		public string[] EventType = new string[] {"Check-In", "Copy", "Insert", "Move", "Undo Check-Out"};
		public enum ActionStep : int 
		{
			Approved,
			Declined
		}

		public enum NavButton : int 
		{
			Next,
			Back,
			Cancel,
			Delete,
			Publish
		}

		// Delegate Functions
		public delegate void EventHandlerMoveNext(string Panel);
		public delegate void EventHandlerSaveState(CWFData data);
		public delegate void EventHandlerInitPageTitle(string PageTitle);

		public UCBase()
		{
		}

		public event EventHandlerMoveNext MoveNext;
		public event EventHandlerSaveState SaveState;
		public event EventHandlerInitPageTitle InitPageTitle;

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
		}

		/// <summary>
		/// Skips rendering when the parent container is hidden; this assumes Parent is never null.
		/// </summary>
		protected override void Render(HtmlTextWriter writer)
		{
			// If this UC is not visibile, then don't bother rendering it.  This is a bit of an optimization
			if (this.Parent.Visible == false) return;

			// Otherwise call the parent's Render method
			base.Render(writer);
		}
						
		protected override void OnPreRender(EventArgs e)
		{
			System.Text.StringBuilder ctrlTitleName;
			string ctrlTitle;
			//Get the UC page title it must follow the naming convention of "lbl" + "pageName" + "_PageTitle" 

			ctrlTitleName = new System.Text.StringBuilder(this.ID.Length + 5);
			// Drops the last character of the ID before building the label name, so an ID of
			// "Step1" yields "lblStep_PageTitle". An empty ID makes Substring throw.
			ctrlTitleName.Append("lbl" + this.ID.Substring(0, (this.ID.Length - 1)));
			ctrlTitleName.Append("_PageTitle");
			ctrlTitle = ctrlTitleName.ToString();
			// After the initializations set the user control title
			this.InitThePageTitle(ctrlTitle);
			
			base.OnPreRender(e);	
		}

		/// <summary>
		/// Any failure is swallowed, including no handler attached to InitPageTitle, so a panel
		/// without a title label still renders.
		/// </summary>
		protected void InitThePageTitle(string PageTitle)
		{
			try
			{
				this.InitPageTitle(PageTitle);
			}
			catch
			{
				// Do Nothing, nessasary!!
			}
		}

		protected void SaveTheState()
		{
			SaveState(ucCWFData);
		}

		protected void MoveNextPage()
		{
			// View state is switched off before leaving, so this panel's old values are not
			// carried into the next panel.
			this.EnableViewState = false;
			MoveNext(ucCWFData.ucPage);
		}

		
		protected void addNewUsers()
		{
			// Add Usernames to the Process for Add To Role
			this.MoveNext("pnlAddUsers");
		}

		protected void Cancel()
		{
			// Default the workflow setting panel to false, meaning no workflow definition
			this.MoveNext("pnlWorkflowMain");
				
		}
		
		protected override void OnUnload(EventArgs e)
		{
			base.OnUnload(e);
		}

		/// <summary>
		/// Returns the folder path without its first segment: "Shared Documents/A/B" gives "A/B".
		/// It returns empty for the list root, and the whole Url when that Url has no slash.
		/// </summary>
		protected string GetSubFoldersOnly()
		{
			string FolderURL = spFolder.Url;	// ex. Shared Documents/WorkflowApprovals/folder...
			string[] folders = FolderURL.Split('/');
			string folderName = "";

			if(spFolder.Name != spList.RootFolder.Name)	//If Temp or real "WorkflowApproval" folder pass the url
			{
				//Check to seeif we have any sub folder urls to store.
				if(folders.Length > 1)	//If got any sub folder strip out the parent folder name
				{
					for (int i=1;i<folders.Length ;++i)
					{
						folderName += folders.GetValue(i).ToString() + "/";
					}
					// Removes the trailing slash added by the loop.
					folderName = folderName.Substring(0, folderName.Length - 1);
				}
				else
				{
					//No sub folders pass spFolder.Url.  
					folderName = spFolder.Url;
				}
			}
			//Return empty for the root folder or the Sub-Folders Url
			return folderName;	
		}


		/// <summary>
		/// Builds the link back to the list's default view, opened on the current folder when that
		/// folder is not the list root.
		/// </summary>
		protected string GetReturnURL()
		{
			string returnURL = "";

			if(spFolder.Name != spList.RootFolder.Name)	//If Temp or real "WorkflowApproval" folder pass the url
			{
				returnURL =  spWeb.ServerRelativeUrl.ToString() + "/" + spList.DefaultView.Url.ToString();
				returnURL += "?RootFolder=" +  SPEncode.UrlEncode(spWeb.ServerRelativeUrl.ToString()) + SPEncode.UrlEncode("/") + SPEncode.UrlEncode(spFolder.Url);
				// The view ID goes in upper case between braces, each part URL-encoded.
				returnURL += "&View=" + SPEncode.UrlEncode("{").ToString().ToLower() + SPEncode.UrlEncode(spList.DefaultView.ID.ToString().ToUpper()) + SPEncode.UrlEncode("}").ToString().ToLower();
			}
			else
			{
				returnURL = spWeb.ServerRelativeUrl.ToString() + "/" + spList.DefaultView.Url.ToString();	
			}
			
			return returnURL;

		}

		
		protected void AddContextItems(CWFData data) 
		{
			// Both keys are written together, so checking one tells whether the other already
			// exists.
			if(!Context.Items.Contains("wpCWFData"))
			{
				Context.Items.Add("wpCWFData",data);
				Context.Items.Add("FolderURL",spFolder.Url);			
			}
			else
			{
				Context.Items["wpCWFData"]=data;	
				Context.Items["FolderURL"]=spFolder.Url;
		
			}
		}

		/// <summary>
		/// Copies the catalogue entry picked by "SelectedActionIndex" into the current action; a
		/// missing or non-numeric index makes int.Parse throw.
		/// </summary>
		private void GetActionData()
		{
			int actionIdx = int.Parse(ucCWFData.myState["SelectedActionIndex"]);
			ucCWFData.currentAction.Description = Actions.Item(actionIdx).Description;
			ucCWFData.currentAction.IPCProcess = Actions.Item(actionIdx).IPCProcess;
			ucCWFData.currentAction.Name = Actions.Item(actionIdx).Name;	
			ucCWFData.currentAction.Panel = Actions.Item(actionIdx).Panel;
		}

		/// <summary>
		/// The "NewAction" state flag must be exactly "true" to add; any other value, or none,
		/// updates the current action.
		/// </summary>
		public void AddOrUpdateAction(string actionBase, string userNote, string serializedXml)
		{
			if(ucCWFData.myState["NewAction"] == "true")
			{
				AddAction(actionBase, userNote, serializedXml);
			}
			else
			{
				UpdateAction(userNote, serializedXml);
			}
		}

		private void AddAction(string actionBase, string userNote, string serializedXml)
		{
			int idxCount = 0;

			SourceCode.SharePointWorkflowServices2005.ConfigObject.Action newAction = new SourceCode.SharePointWorkflowServices2005.ConfigObject.Action();
			// ActionType from state is parsed ignoring case; any value that is not an approval
			// type files the step under declined actions.
			newAction.Type = (SourceCode.SharePointWorkflowServices2005.ConfigObject.ActionTypes)Enum.Parse(typeof(SourceCode.SharePointWorkflowServices2005.ConfigObject.ActionTypes), ucCWFData.myState["ActionType"], true);

			//Determin which way the workflow must flow on finish of a certain step.
			if(newAction.Type == SourceCode.SharePointWorkflowServices2005.ConfigObject.ActionTypes.Approved)
			{
				//Add successfull process to next action
				foreach(SourceCode.SharePointWorkflowServices2005.ConfigObject.Action act in ucCWFData.WFConfig.ApprovalActions)
				{
					// idxCount is only counted here and not used afterwards.
					if(act.ActionBase == actionBase)
					{
						idxCount++;
					}
				}
				ucCWFData.WFConfig.ApprovalActions.Add(newAction);
				ucCWFData.currentAction = newAction;
				GetActionData();
			}
			else
			{
				//If process fails go to a next action
				foreach(SourceCode.SharePointWorkflowServices2005.ConfigObject.Action act in ucCWFData.WFConfig.DeclinedActions)
				{
					if(act.ActionBase == actionBase)
					{
						idxCount++;
					}
				}
				ucCWFData.WFConfig.DeclinedActions.Add(newAction);
				ucCWFData.currentAction = newAction;
				GetActionData();
			}

			// These are set after GetActionData, so catalogue data cannot overwrite the caller's
			// base, note and XML.
			ucCWFData.currentAction.ActionBase = actionBase;
			ucCWFData.currentAction.UserNote = userNote;
			ucCWFData.currentAction.SerializedXML = serializedXml;	
			SaveTheState();	
		}

		private void UpdateAction(string userNote, string serializedXml)
		{
			ucCWFData.currentAction.UserNote = userNote;
			ucCWFData.currentAction.SerializedXML = serializedXml;	
			SaveTheState();
		}

	}
}

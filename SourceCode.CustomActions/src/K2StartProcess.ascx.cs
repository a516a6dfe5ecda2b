using System;
using System.Data;
using System.Text.RegularExpressions;
using System.Resources;
using System.Reflection;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using SourceCode.SharePointWorkflowServicesWebObject;
using SourceCode.K2Mng;

namespace SourceCode.CustomActions
{
    /// <summary>
    /// Lets an administrator pick a K2 process. The server, folder and name are saved as the
    /// action's XML, and the note is saved separately.
    /// </summary>
    public class K2StartProcess : UCBase
    {
        protected System.Web.UI.WebControls.Label lblPageDescription;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnBack;
        protected System.Web.UI.WebControls.TextBox txtUserNote;
        protected System.Web.UI.WebControls.Label lblNotes;
        protected System.Web.UI.WebControls.Label lblAdditionalSettingsInstructions;
        protected System.Web.UI.WebControls.Label lblAdditionalSettings;
        protected System.Web.UI.WebControls.Label lblProcessDetailsInstructions;
        protected System.Web.UI.WebControls.DropDownList ddlProcesses;
        protected System.Web.UI.WebControls.Label lblProcesses;
        protected System.Web.UI.WebControls.Button btnConnect;
        protected System.Web.UI.WebControls.Label lblK2Server;
        protected System.Web.UI.WebControls.TextBox txtK2Server;
        protected System.Web.UI.WebControls.CustomValidator cvErrors;
        protected System.Web.UI.WebControls.Label lblProcessDetails;
        public string DefaultButton = "";
        public string BackButton = "";

        private void Page_Load(object sender, System.EventArgs e)
        {
            // OnPreRender reads this through SetupControls. Load always fires before PreRender, so
            // it is set in time.
            ConfigWFRM = new ResourceManager("SourceCode.CustomActions.Resources.K2Configurable",Assembly.GetExecutingAssembly());
        }

        /// <summary>
        /// This runs after the click handlers, so they read the posted values first. LoadData fills
        /// the server box, the process list and the note when the panel is shown, not again on its
        /// own postbacks (Connect, a refused OK); MoveNextPage drops the flag with the view state.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            SetupControls();
            if (ViewState["Loaded"] == null) LoadData();
            ViewState["Loaded"] = true;
        }

        private void LoadData()
        {
            try
            {   
                // If we are editing existing data, Load in the XML.
                if (ucCWFData.myState["NewAction"] == "false" && ucCWFData.currentAction != null && ucCWFData.currentAction.SerializedXML != "")
                {          
                    ProcessDetails pd = ProcessDetails.GetProcess(ucCWFData.currentAction.SerializedXML);                   
                    txtK2Server.Text = pd.K2ServerName;
                    FillProcessList();
                    // FindByText returns null if the saved process is no longer listed. The
                    // exception that follows lands in the catch below.
                    ddlProcesses.Items.FindByText(pd.FullName).Selected=true;
                    // btnOK_Click stores the note through XmlConvert.EncodeName, so it must be
                    // decoded here.
                    txtUserNote.Text = XmlConvert.DecodeName(ucCWFData.currentAction.UserNote); 
                }
                else
                {
                    txtK2Server.Text = Common.GetK2Server;
                    FillProcessList();
                    txtUserNote.Text = "";
                }
            }
            catch (Exception ex)
            {
                // Errors are shown through the validator instead of escaping from PreRender.
                cvErrors.ErrorMessage = ex.Message;
                cvErrors.IsValid = false;
            }
        }

        /// <summary>
        /// Xml returned is used to start the specified K2 process instance.
        /// </summary>
        /// <returns></returns>
        private string GetProcessXml()
        {
            ProcessDetails pd = new ProcessDetails();
            string folder = "";
            string name = "";
            // This throws when a placeholder item is selected, because those items contain no
            // backslash.
            GetProcessFolderAndName(ref folder, ref name);
            
            pd.K2ServerName = txtK2Server.Text;
            // This is the same fixed port that FillProcessList logs in on.
            pd.Port=5252;
            pd.Folder = folder;
            pd.Name = name;
            // LoadData looks up this exact text in the list when the action is edited.
            pd.FullName = ddlProcesses.SelectedItem.Text;
            return pd.GetXML();
        }

        /// <summary>
        /// Use this method to ensure no invalid characters are in the description.
        /// </summary>
        /// <returns></returns>
        private bool CheckFields()
        {
            Regex regEx = new Regex(Common.DefaultRegEx);
            if ((txtUserNote.Text.Length > 0) && (regEx.IsMatch(txtUserNote.Text) == false))
            {
                string Javascript = ConfigWFRM.GetString("ErrorInvalidCharacters", ci);
                Javascript = Javascript.Replace("{0}", lblNotes.Text);
                this.Page.RegisterClientScriptBlock("", "<script language='javascript'>alert('" + Javascript + "');</script>");
                return false;
            }
            else if (txtUserNote.Text.Length > 8000)
            {
                string Javascript = ConfigWFRM.GetString("ErrorTextExceedingCharLimit8000", ci);
                Javascript = Javascript.Replace("{0}", lblNotes.Text);
                this.Page.RegisterClientScriptBlock("", "<script language='javascript'>alert('" + Javascript + "');</script>");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Localize the components on the page.
        /// </summary>
        private void SetupControls()
        {  
            DefaultButton = "";                                                 // Default button to use on this page.
            BackButton = btnCancel.UniqueID.Replace(":", "_");                  // Backbutton to use on this page. Note the Replace, fix it should / is used.
            UICommon.setLabelValues(this, ConfigWFRM, ci);                      // Translate the on page literals to localized text.
            lblPageDescription.Text = ConfigWFRM.GetString("lblK2StartProcess_PageDescription", ci);
        }
        

        /// <summary>
        /// Fills the drop down list with the k2 process in the K2Server's Processes catalog.
        /// </summary>
        private void FillProcessList()
        {
            K2Manager k2m = new K2Manager();
            try
            {
                // The port is fixed at 5252. Only the server name comes from the text box.
                k2m.Login(txtK2Server.Text, 5252);
                ProcessSets procs = k2m.GetProcSets();
                
                // The list is cleared first so that repeated Connect clicks don't duplicate entries.
                ddlProcesses.Items.Clear();
                foreach (ProcessSet p in procs)
                {
                    // Processes in these two folders are never offered.
                    if (p.Folder!="SharePoint Workflow Services" && p.Folder!="CustomActions")
                        ddlProcesses.Items.Add(new ListItem(p.FullName, p.ProcSetID.ToString()));
                }
                // check to see if any items were added, either display "None Found" else
                // display " - Select - "
                
                if (ddlProcesses.Items.Count==0)
                    ddlProcesses.Items.Add("None Found");
                else
                    ddlProcesses.Items.Insert(0, new ListItem(" - Select - ", "-1"));
                    
            }
            catch (Exception ex)
            {
                cvErrors.ErrorMessage = ex.Message;
                cvErrors.IsValid = false;
            }
            finally
            {
                // Logout runs even when Login or GetProcSets throws.
                k2m.Logout();
            }
        }

        /// <summary>
        /// Returns the folder and name of a K2 process taken from the process drop down list
        /// based on folder named separated by \\ e.g. FinanceFolder\\InvestorsProcesses\\NourishFund
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="name"></param>
        private void GetProcessFolderAndName(ref string folder, ref string name)
        {
            // The folder is everything before the last backslash. For example,
            // "Finance\Investors\Fund" gives folder "Finance\Investors" and name "Fund".
            string processFullname = ddlProcesses.SelectedItem.Text;
            int last = processFullname.LastIndexOf('\\');
            folder = processFullname.Substring(0, last);
            name = processFullname.Substring(last + 1);
        }
        

        /// <summary>
        /// When the connect button is clicked, refresh the list of K2 processes. This allows the K2 process to be changed if necessary.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnConnect_Click(object sender, EventArgs e)
        {
            FillProcessList();
        }

        private void btnBack_Click(object sender, EventArgs e)
        {
            // Do you want to return back to the page you came from or to the main configuration page?
            // Back here means back to the main.
            if (ucCWFData.myState["NewAction"] == "true")
            {   
                // A new action returns to ucBackPage, and an edited one returns to the stored
                // BackPanel.
                ucCWFData.ucPage = ucCWFData.ucBackPage; 
            }
            else {
                ucCWFData.ucPage = ucCWFData.myState["BackPanel"];
            }
            MoveNextPage();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            if (!CheckFields()) return;
            // The note is encoded so that characters not allowed in XML names survive storage.
            // LoadData decodes it.
            AddOrUpdateAction(ucCWFData.myState["ActionBase"], XmlConvert.EncodeName(txtUserNote.Text), GetProcessXml());
            // The state is saved before the page switches, so the new or changed action is kept.
            SaveTheState();
            
            ucCWFData.ucPage = ucCWFData.myState["BackPanel"];
            MoveNextPage();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            ucCWFData.ucPage = ucCWFData.myState["BackPanel"];
            MoveNextPage();
        }

        #region Web Form Designer generated code
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // InitializeComponent runs first so the click and Load handlers are attached before
            // any of those events fire.
            base.OnInit(e);
        }
        
        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {    
            this.btnConnect.Click += new System.EventHandler(this.btnConnect_Click);
            this.btnBack.Click += new System.EventHandler(this.btnBack_Click);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            this.Load += new System.EventHandler(this.Page_Load);                  
        }
        #endregion

    }
}

<%@ Page Language="C#" %>
<%@ Import Namespace="SourceCode.SharePointWorkflowServicesWebObject" %>
<%@ Import Namespace="SourceCode.SharePointWorkflowServices2005.ConfigObject" %>
<script runat="server">
// The configuration wizard's part and no more: it loads the panel with the wizard state and the
// actions catalogue, keeps both across postbacks, and shows the saved actions and the page that
// the panel moves to.
CWFData data;

void Page_Load(object sender, EventArgs e)
{
	data = (CWFData)ViewState["data"];
	if (data == null)
	{
		data = new CWFData();
		data.ucPage = "K2StartProcess";
		data.ucBackPage = "pnlActionTypes";
		data.myState["NewAction"] = "true";
		data.myState["ActionBase"] = "Stage1";
		data.myState["ActionType"] = "Approved";
		data.myState["BackPanel"] = "pnlActions";
		data.myState["SelectedActionIndex"] = "0";
		SourceCode.SharePointWorkflowServices2005.ConfigObject.Action entry = new SourceCode.SharePointWorkflowServices2005.ConfigObject.Action();
		entry.Name = "Start a process";
		entry.Description = "Starts a workflow process";
		entry.IPCProcess = "CustomActions\\StartProcess";
		entry.Panel = "K2StartProcess";
		ActionsCollection actions = new ActionsCollection();
		actions.Add(entry);
		ViewState["data"] = data;
		ViewState["actions"] = actions;
	}
	UCBase panel = (UCBase)LoadControl("~/K2StartProcess.ascx");
	panel.ID = "K2StartProcess1";
	panel.ucCWFData = data;
	panel.Actions = (ActionsCollection)ViewState["actions"];
	panel.MoveNext += delegate(string page) { data.ucPage = page; };
	panel.SaveState += delegate(CWFData saved) { ViewState["data"] = saved; lblSaved.Text = "SaveState raised."; };
	panel.InitPageTitle += delegate(string title) { lblTitle.Text = title; };
	holder.Controls.Add(panel);
}

// The wizard's list of actions: edit the first one.
void btnEdit_Click(object sender, EventArgs e)
{
	data.myState["NewAction"] = "false";
	data.currentAction = data.WFConfig.ApprovalActions.Item(0);
	data.ucPage = "K2StartProcess";
}

void Page_PreRender(object sender, EventArgs e)
{
	holder.Visible = data.ucPage == "K2StartProcess";
	btnEdit.Visible = !holder.Visible && data.WFConfig.ApprovalActions.Count > 0;
	lblPage.Text = data.ucPage;
	System.Text.StringBuilder sb = new System.Text.StringBuilder();
	foreach (ActionsCollection list in new ActionsCollection[] { data.WFConfig.ApprovalActions, data.WFConfig.DeclinedActions })
		foreach (SourceCode.SharePointWorkflowServices2005.ConfigObject.Action a in list)
			sb.Append("<tr><td>" + a.Type + "</td><td>" + Server.HtmlEncode(a.Name) + "</td><td>" + Server.HtmlEncode(a.ActionBase) + "</td><td>" + Server.HtmlEncode(a.UserNote) + "</td><td>" + Server.HtmlEncode(a.SerializedXML) + "</td></tr>");
	litActions.Text = sb.ToString();
}
</script>
<html>
<body>
<form runat="server">
	<h3><asp:Label id="lblTitle" runat="server" EnableViewState="false" /></h3>
	<p>Page: <asp:Label id="lblPage" runat="server" /> <asp:Label id="lblSaved" runat="server" EnableViewState="false" /></p>
	<asp:PlaceHolder id="holder" runat="server" />
	<asp:Button id="btnEdit" runat="server" Text="Edit" OnClick="btnEdit_Click" />
	<table id="actions">
		<tr><th>Type</th><th>Name</th><th>Base</th><th>Note</th><th>Process</th></tr>
		<asp:Literal id="litActions" runat="server" />
	</table>
</form>
</body>
</html>

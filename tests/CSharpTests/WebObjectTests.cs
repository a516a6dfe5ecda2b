/*
 * Exercises the SharePoint workflow wizard's web layer with xUnit: panel lifecycle and events,
 * adding or editing workflow actions in the shared wizard state, folder and return-URL helpers,
 * resource-driven captions, report tables and process lookup. SitePanel sets up the web, list and
 * folder a panel reads. ActionPanel seeds an actions catalogue and the state keys that
 * AddOrUpdateAction reads. PanelLife creates the panel's control fields by reflection and calls
 * its protected lifecycle methods in page order. The test that needs HttpContext.Current sets it
 * and clears it in a finally block, so later tests see no context.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using SourceCode.CustomActions;
using SourceCode.SharePointWorkflowServices2005.ConfigObject;
using SourceCode.SharePointWorkflowServicesWebObject;
using Xunit;

public class WebObjectTests
{
    // A wizard panel that opens UCBase's protected helpers to the tests.
    class StartPanel : UCBase
    {
        /// <summary>
        /// Each SaveState callback adds "save:" plus whether the data passed is this panel's own
        /// ucCWFData, so tests check both that the event fired and what it carried.
        /// </summary>
        public List<string> Log = new List<string>();
        public StartPanel()
        {
            SaveState += d => Log.Add("save:" + (d == ucCWFData));
        }
        /// <summary>
        /// These wrappers make the protected UCBase helpers public so the tests can call them
        /// directly.
        /// </summary>
        public string SubFolders() { return GetSubFoldersOnly(); }
        public string ReturnUrl() { return GetReturnURL(); }
        public void AddItems(CWFData d) { AddContextItems(d); }
    }

    /// <summary>
    /// A missing key yields null, which lets SetLabelValues show that a control with no entry keeps
    /// its text.
    /// </summary>
    class DictResources : ResourceManager
    {
        public Dictionary<string, string> Strings = new Dictionary<string, string>();
        public override string GetString(string name, CultureInfo culture)
        {
            string s;
            return Strings.TryGetValue(name, out s) ? s : null;
        }
    }

    /// <summary>
    /// A fixed view id lets the expected return URL spell out its braced, upper-case form.
    /// </summary>
    static readonly Guid ViewId = new Guid("0a1b2c3d-4e5f-6789-abcd-ef0123456789");

    /// <summary>
    /// Web and list root are the same for every panel; only the folder URL varies, and it alone
    /// drives the sub-folder and return-URL results.
    /// </summary>
    static StartPanel SitePanel(string folderUrl)
    {
        var p = new StartPanel();
        p.spWeb = new SPWeb("/sites/team");
        p.spList = new SPList(new SPFolder("Shared Documents"), new SPView("Shared Documents/Forms/AllItems.aspx", ViewId));
        p.spFolder = new SPFolder(folderUrl);
        return p;
    }

    static string Render(Control c)
    {
        var sw = new StringWriter();
        c.RenderControl(new HtmlTextWriter(sw));
        return sw.ToString();
    }

    // A page that renders a panel's buttons and boxes outside a form.
    class FormlessPage : Page { public override void VerifyRenderingInServerForm(Control control) { } }

    [Fact]
    public void PanelLife()
    {
        // Event validation is off, and the page skips the form check, so the panel's buttons can
        // render with no form around them.
        var page = new FormlessPage { EnableEventValidation = false };
        var holder = new PlaceHolder();
        page.Controls.Add(holder);
        var panel = new K2StartProcess { ID = "K2StartProcess1", ucCWFData = new CWFData() };
        // BackPanel is what the Cancel button raises through MoveNext, seen below as
        // "next:pnlSummary".
        panel.ucCWFData.myState["BackPanel"] = "pnlSummary";
        // The controls that the panel's markup makes.
        foreach (var f in typeof(K2StartProcess).GetFields(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
        {
            // The loop requires every non-public instance field declared on K2StartProcess to be a
            // control type with a parameterless constructor; any other field makes the creation or
            // cast throw.
            var c = (Control)Activator.CreateInstance(f.FieldType);
            c.ID = f.Name;
            f.SetValue(panel, c);
            panel.Controls.Add(c);
        }
        holder.Controls.Add(panel);
        var log = new List<string>();
        panel.MoveNext += p => log.Add("next:" + p);
        panel.SaveState += d => log.Add("save:" + (d == panel.ucCWFData));
        // Invokes a protected lifecycle method by name; the calls below follow page order: Init,
        // then Load, then PreRender.
        Action<string> step = name => typeof(K2StartProcess).GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(panel, new object[] { EventArgs.Empty });
        step("OnInit");
        step("OnLoad");
        step("OnPreRender"); // no InitPageTitle handler: fine
        // Once a handler is attached, PreRender hands it the page-title resource key, not a
        // translated caption.
        string title = null;
        panel.InitPageTitle += t => title = t;
        step("OnPreRender");
        Assert.Equal("lblK2StartProcess_PageTitle", title);

        ((IPostBackEventHandler)panel.FindControl("btnCancel")).RaisePostBackEvent("");
        // SaveTheState is protected on UCBase; calling it after Cancel gives the log order next
        // then save.
        typeof(UCBase).GetMethod("SaveTheState", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(panel, null);
        Assert.Equal(new[] { "next:pnlSummary", "save:True" }, log);
        Assert.False(panel.EnableViewState);

        Assert.Contains(">Note<", Render(panel));
        // An invisible ancestor hides its children, so the panel then renders nothing.
        holder.Visible = false;
        Assert.Equal("", Render(panel));
    }

    /// <summary>
    /// Email is at index 0 and StartProcess at index 1, so SelectedActionIndex "1" picks
    /// StartProcess, whose name, description, IPC process and panel are copied into the new action.
    /// </summary>
    static StartPanel ActionPanel(string newAction, string type)
    {
        var p = new StartPanel { ucCWFData = new CWFData(), Actions = new ActionsCollection() };
        foreach (var n in new[] { "Email", "StartProcess" })
            p.Actions.Add(new SourceCode.SharePointWorkflowServices2005.ConfigObject.Action { Name = n, Description = n + " desc", IPCProcess = n + "IPC", Panel = "pnl" + n });
        p.ucCWFData.myState["NewAction"] = newAction;
        p.ucCWFData.myState["ActionType"] = type;
        p.ucCWFData.myState["SelectedActionIndex"] = "1";
        return p;
    }

    [Fact]
    public void AddOrUpdateAction()
    {
        // Lower-case "approved" still maps to ActionTypes.Approved, and "Declined" below maps to
        // the declined list, so the type text is matched without regard to case.
        var p = ActionPanel("true", "approved");
        p.AddOrUpdateAction("Stage1", "note", "<x/>");
        var a = p.ucCWFData.currentAction;
        Assert.Same(a, p.ucCWFData.WFConfig.ApprovalActions.Item(0));
        Assert.Empty(p.ucCWFData.WFConfig.DeclinedActions);
        Assert.Equal(ActionTypes.Approved, a.Type);
        Assert.Equal(new[] { "StartProcess", "StartProcess desc", "StartProcessIPC", "pnlStartProcess", "Stage1", "note", "<x/>" },
            new[] { a.Name, a.Description, a.IPCProcess, a.Panel, a.ActionBase, a.UserNote, a.SerializedXML });
        // Each successful call raises SaveState once with the panel's own data.
        Assert.Equal(new[] { "save:True" }, p.Log);

        p = ActionPanel("true", "Declined");
        p.AddOrUpdateAction("Stage1", "n", "");
        Assert.Same(p.ucCWFData.currentAction, p.ucCWFData.WFConfig.DeclinedActions.Item(0));
        Assert.Empty(p.ucCWFData.WFConfig.ApprovalActions);

        // Any flag but "true" updates the current action only.
        p.ucCWFData.myState["NewAction"] = "false";
        // ActionBase stays Stage1 after this call: an update changes the note and XML but not the
        // base.
        p.AddOrUpdateAction("other", "edited", "<y/>");
        a = p.ucCWFData.currentAction;
        Assert.Equal(new[] { "Stage1", "edited", "<y/>" }, new[] { a.ActionBase, a.UserNote, a.SerializedXML });
        Assert.Single(p.ucCWFData.WFConfig.DeclinedActions);
        // Two saves in all, one for each AddOrUpdateAction call on this panel.
        Assert.Equal(2, p.Log.Count);
    }

    [Fact]
    public void AddActionErrors()
    {
        // An unknown type text throws ArgumentException, and a missing SelectedActionIndex throws
        // ArgumentNullException; neither failure raises SaveState.
        Assert.Throws<ArgumentException>(() => ActionPanel("true", "Maybe").AddOrUpdateAction("b", "", ""));
        var p = ActionPanel("true", "Approved");
        p.ucCWFData.myState.Remove("SelectedActionIndex");
        Assert.Throws<ArgumentNullException>(() => p.AddOrUpdateAction("b", "", ""));
        Assert.Empty(p.Log);
    }

    [Fact]
    public void SharePointHelpers()
    {
        // When the folder is the list root, there is no sub-folder and the return URL is the view
        // URL alone.
        var root = SitePanel("Shared Documents");
        Assert.Equal("", root.SubFolders());
        Assert.Equal("/sites/team/Shared Documents/Forms/AllItems.aspx", root.ReturnUrl());

        // For a nested folder, the sub-folder is the path after its first slash. The return URL
        // adds RootFolder, the escaped server-relative folder path, and View, the escaped braced
        // id.
        var sub = SitePanel("Shared Documents/WorkflowApprovals/Q1");
        Assert.Equal("WorkflowApprovals/Q1", sub.SubFolders());
        Assert.Equal("/sites/team/Shared Documents/Forms/AllItems.aspx?RootFolder=%2Fsites%2Fteam%2FShared%20Documents%2FWorkflowApprovals%2FQ1"
            + "&View=%7b0A1B2C3D-4E5F-6789-ABCD-EF0123456789%7d", sub.ReturnUrl());
        // A folder URL without a slash is passed on whole.
        Assert.Equal("Approvals", SitePanel("Approvals").SubFolders());

        // AddContextItems writes into HttpContext.Current.Items, so a minimal context is created
        // here and reset in finally.
        HttpContext.Current = new HttpContext(new HttpRequest("", "http://127.0.0.1/", ""), new HttpResponse(new StringWriter()));
        try
        {
            CWFData first = new CWFData(), second = new CWFData();
            sub.AddItems(first);
            Assert.Same(first, HttpContext.Current.Items["wpCWFData"]);
            Assert.Equal("Shared Documents/WorkflowApprovals/Q1", HttpContext.Current.Items["FolderURL"]);
            // A second call replaces both items rather than keeping the first.
            root.AddItems(second);
            Assert.Same(second, HttpContext.Current.Items["wpCWFData"]);
            Assert.Equal("Shared Documents", HttpContext.Current.Items["FolderURL"]);
        }
        finally { HttpContext.Current = null; }
    }

    [Fact]
    public void SetLabelValues()
    {
        // Keys are control IDs; lblMissing has no entry, so it keeps its text.
        var rm = new DictResources();
        rm.Strings["lblTitle"] = "Title";
        rm.Strings["btnOK"] = "OK";
        rm.Strings["tdHead"] = "<b>Head</b>";
        rm.Strings["lblSub"] = "Sub";
        var root = new Control();
        var inner = new Panel();
        root.Controls.Add(new Label { ID = "lblTitle", Text = "t" });
        root.Controls.Add(inner);
        inner.Controls.Add(new Button { ID = "btnOK", Text = "b" });
        inner.Controls.Add(new Label { ID = "lblMissing", Text = "kept" });
        var cell = new HtmlTableCell { ID = "tdHead" };
        inner.Controls.Add(cell);
        var sub = new SubLabel { ID = "lblSub", Text = "own" };
        inner.Controls.Add(sub);

        UICommon.setLabelValues(root, rm, CultureInfo.InvariantCulture);

        Assert.Equal("Title", ((Label)root.Controls[0]).Text);
        Assert.Equal("OK", ((Button)inner.Controls[0]).Text);
        Assert.Equal("kept", ((Label)inner.Controls[1]).Text);
        // An HtmlTableCell receives the string as InnerHtml, so the markup passes through without
        // escaping.
        Assert.Equal("<b>Head</b>", cell.InnerHtml);
        Assert.Equal("own", sub.Text); // only the exact control types get captions
    }

    /// <summary>
    /// A Label subclass, used to show that a derived type gets no caption even when its ID has an
    /// entry.
    /// </summary>
    class SubLabel : Label { }

    [Fact]
    public void ReportTable()
    {
        // Two body rows, r1 and r2, plus a one-cell header row.
        var source = new Table();
        foreach (var n in new[] { "r1", "r2" })
        {
            var r = new TableRow();
            r.Cells.Add(new TableCell { Text = n });
            source.Rows.Add(r);
        }
        var header = new TableRow();
        header.Cells.Add(new TableCell { Text = "h" });

        var t = new ReportUCBase().CreateReportTable(header, source.Rows);
        // The header comes first, followed by the source rows in their order.
        Assert.Equal(new[] { "h", "r1", "r2" }, new[] { t.Rows[0].Cells[0].Text, t.Rows[1].Cells[0].Text, t.Rows[2].Cells[0].Text });

        // A null header and a header with no cells each throw a plain Exception.
        Assert.Equal("Header Row is emtpy or null", Assert.Throws<Exception>(() => new ReportUCBase().CreateReportTable(null, source.Rows)).Message);
        Assert.Throws<Exception>(() => new ReportUCBase().CreateReportTable(new TableRow(), source.Rows));
    }

    [Fact]
    public void ProcessesAndWizardState()
    {
        var procs = new ProcessCollection();
        procs.Add(new Process { Name = "Leave" });
        procs.Add(new Process { Name = "Expense" });
        // GetProcess matches the name exactly, so lower-case "expense" finds nothing.
        Assert.Same(procs[1], procs.GetProcess("Expense"));
        Assert.Null(procs.GetProcess("expense"));

        // A fresh CWFData already has a WFConfig, and each read returns the same instance.
        var data = new CWFData();
        var config = data.WFConfig;
        Assert.NotNull(config);
        Assert.Same(config, data.WFConfig);
    }
}

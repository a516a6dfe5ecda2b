/*
 * Runs the custom-actions web application as three local servers, each reading its own generated
 * workflow-server data file, and drives its start-a-process panel the way a browser would.
 * CustomActionsSite writes the data files, starts the servers through serve.sh on free ports,
 * waits until each answers and stops them at the end; xUnit shares one instance across all tests
 * of CustomActionsTests. Browser keeps the last HTML page, rebuilds the posted form from its
 * inputs, textareas and selects, and reads the panel's state back out of the markup.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

// Serves 005's web application through serve.sh three times: on a server holding process sets, on one
// holding sets only in the two folders that the panel leaves out, and on one of another name than
// K2Config.xml's.
public class CustomActionsSite : IDisposable
{
    public readonly string Url, EmptyUrl, OtherUrl;
    readonly List<Process> servers = new List<Process>();
    /// <summary>
    /// A fresh temporary folder per fixture holds the three data files; Dispose deletes it with
    /// everything in it.
    /// </summary>
    readonly string folder = Path.Combine(Path.GetTempPath(), "h005-" + Guid.NewGuid().ToString("N"));

    public CustomActionsSite()
    {
        Directory.CreateDirectory(folder);
        Url = Start("full.xml", "localhost", "<ProcSet ID='1' Name='Order' Folder='Sales' /><ProcSet ID='2' Name='Leave' Folder='HR' /><ProcSet ID='5' Name='Refund' Folder='Sales\\Returns' />");
        EmptyUrl = Start("empty.xml", "localhost", "");
        OtherUrl = Start("other.xml", "wf-prod", "<ProcSet ID='1' Name='Invoice' Folder='Billing' />");
        // Each server gets up to 121 attempts, half a second apart (about a minute), before the
        // last WebException is rethrown.
        foreach (string url in new[] { Url, EmptyUrl, OtherUrl })
            for (int i = 0; ; i++)
                try { new WebClient().DownloadString(url); break; }
                catch (WebException) { if (i == 120) throw; Thread.Sleep(500); }
    }

    string Start(string name, string server, string sets)
    {
        string data = Path.Combine(folder, name);
        // Every file also lists two sets in the folders the panel leaves out, which is why the
        // empty site shows None Found.
        File.WriteAllText(data, "<WorkflowServer Name='" + server + "' Port='5252' User='DEMO\\Admin' Admin='true' ClientVersion='4'><ProcSets>" + sets
            + "<ProcSet ID='3' Name='Notify' Folder='CustomActions' /><ProcSet ID='4' Name='Approve' Folder='SharePoint Workflow Services' /></ProcSets></WorkflowServer>");
        // Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        // that serve.sh can bind the port itself.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        // The repository root is two folders above this source file's folder, whose path Source
        // gets through CallerFilePath.
        string root = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Source()), "..", ".."));
        // setsid makes the started process the leader of a new process group whose ID is that
        // process's ID, so Dispose can stop bash and everything it started with one signal.
        var start = new ProcessStartInfo("setsid", "bash serve.sh SourceCode.CustomActions/src " + port) { WorkingDirectory = root, UseShellExecute = false };
        // The server reads its data file from the path in this variable.
        start.EnvironmentVariables["WORKFLOW_SERVER_DATA"] = data;
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        servers.Add(Process.Start(start));
        return "http://127.0.0.1:" + port + "/example/Default.aspx";
    }

    static string Source([CallerFilePath] string path = null) { return path; }

    public void Dispose()
    {
        foreach (Process p in servers)
        {
            // The negative ID sends TERM to the whole process group; each wait for exit is bounded
            // at 10 seconds.
            Process.Start("kill", "-TERM -- -" + p.Id).WaitForExit();
            p.WaitForExit(10000);
        }
        Directory.Delete(folder, true);
    }
}

public class CustomActionsTests : IClassFixture<CustomActionsSite>
{
    readonly CustomActionsSite site;
    public CustomActionsTests(CustomActionsSite site) { this.site = site; }

    // A user at the host page: the last page seen, and its form posted back as a browser does.
    class Browser
    {
        public string Html;
        readonly string url;
        public Browser(string url) { this.url = url; Html = new WebClient().DownloadString(url); }

        /// <summary>
        /// Posts the current form back. Hidden and text inputs, textareas and selects take their
        /// rendered values, then the name and value pairs in fields override them under the user
        /// control's prefix. The clicked button is posted with a dummy value so the page knows
        /// which one fired; btnEdit sits outside the control and goes under its bare name. Example:
        /// Click("btnOK", "ddlProcesses", "5") posts the prefixed ddlProcesses as 5 and the
        /// prefixed btnOK as x.
        /// </summary>
        public Browser Click(string button, params string[] fields)
        {
            var form = new NameValueCollection();
            foreach (Match m in Regex.Matches(Html, "<input [^>]*type=\"(?:hidden|text)\"[^>]*>"))
                form[Attr(m.Value, "name")] = Attr(m.Value, "value") ?? "";
            // An optional line break right after the opening tag is skipped, since a rendered
            // textarea may begin with one.
            foreach (Match m in Regex.Matches(Html, "<textarea [^>]*name=\"([^\"]+)\"[^>]*>\r?\n?([^<]*)</textarea>"))
                form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
            foreach (Match m in Regex.Matches(Html, "<select name=\"([^\"]+)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
            {
                Match o = Regex.Match(m.Groups[2].Value, "<option selected=\"selected\" value=\"([^\"]*)\"");
                // A select with no selected option posts its first option's value, as a browser
                // does.
                if (!o.Success) o = Regex.Match(m.Groups[2].Value, "value=\"([^\"]*)\"");
                if (o.Success) form[m.Groups[1].Value] = o.Groups[1].Value;
            }
            // Fields must come in pairs; an odd count reads past the end of the array.
            for (int i = 0; i < fields.Length; i += 2)
                form["K2StartProcess1$" + fields[i]] = fields[i + 1];
            form[button == "btnEdit" ? button : "K2StartProcess1$" + button] = "x";
            var client = new WebClient { Encoding = Encoding.UTF8 };
            // The response replaces Html, so the next Click posts from the new page.
            Html = Encoding.UTF8.GetString(client.UploadValues(url, form));
            return this;
        }

        static string Attr(string tag, string name)
        {
            // Matches the attribute only when a space precedes it. It returns null when the
            // attribute is absent, so missing values post as empty.
            Match m = Regex.Match(tag, " " + name + "=\"([^\"]*)\"");
            return m.Success ? WebUtility.HtmlDecode(m.Groups[1].Value) : null;
        }

        /// <summary>
        /// Gives an empty string when the label is missing, since the group of a failed match is
        /// empty.
        /// </summary>
        public string Page { get { return Regex.Match(Html, "<span id=\"lblPage\">([^<]*)</span>").Groups[1].Value; } }
        /// <summary>
        /// A save is detected by the text "SaveState raised." anywhere in the page.
        /// </summary>
        public bool Saved { get { return Html.Contains("SaveState raised."); } }
        public string Server { get { return Attr(Regex.Match(Html, "<input [^>]*id=\"K2StartProcess1_txtK2Server\"[^>]*>").Value, "value"); } }
        public string Note { get { return WebUtility.HtmlDecode(Regex.Match(Html, "id=\"K2StartProcess1_txtUserNote\">\r?\n?([^<]*)</textarea>").Groups[1].Value); } }
        public string[] Options { get { return Texts("<option [^>]*>([^<]*)</option>"); } }
        /// <summary>
        /// Empty when no option is marked selected.
        /// </summary>
        public string Selected { get { return WebUtility.HtmlDecode(Regex.Match(Html, "<option selected=\"selected\" [^>]*>([^<]*)</option>").Groups[1].Value); } }
        // The saved actions: type, name, base, note and the process XML, a row each.
        public string[] Actions { get { return Texts("<tr>(<td>.*?)</tr>"); } }

        string[] Texts(string pattern)
        {
            var list = new List<string>();
            foreach (Match m in Regex.Matches(Html, pattern, RegexOptions.Singleline))
                list.Add(WebUtility.HtmlDecode(m.Groups[1].Value));
            return list.ToArray();
        }
    }

    /// <summary>
    /// The fields are separated by two spaces because Row turns each line break, with the
    /// whitespace around it, into two spaces.
    /// </summary>
    static string ProcessXml(string folder, string name, string fullName, string server = "localhost")
    {
        return "<K2ServerName>" + server + "</K2ServerName>  <Port>5252</Port>  <Folder>" + folder + "</Folder>  <Name>" + name + "</Name>  <FullName>" + fullName + "</FullName>";
    }

    /// <summary>
    /// Fails unless exactly one action row is shown.
    /// </summary>
    static string Row(Browser b) { return Regex.Replace(Assert.Single(b.Actions), "\\s*\r?\n\\s*", "  "); }

    [Fact]
    public void NewAction()
    {
        var b = new Browser(site.Url);
        Assert.Contains("<h3><span id=\"lblTitle\">lblK2StartProcess_PageTitle</span></h3>", b.Html);
        Assert.Equal("localhost", b.Server);
        // Options are listed as folder\name in data-file order after the placeholder; the two sets
        // in the left-out folders do not appear.
        Assert.Equal(new[] { " - Select - ", "Sales\\Order", "HR\\Leave", "Sales\\Returns\\Refund" }, b.Options);
        Assert.Empty(b.Actions);

        // 5 is the ID of the set in the nested Returns folder.
        b.Click("btnOK", "ddlProcesses", "5", "txtUserNote", "Ship it, today!");
        Assert.True(b.Saved);
        Assert.Equal("pnlActions", b.Page);
        // After saving, the host switches to the actions panel and the control's markup is gone.
        Assert.DoesNotContain("K2StartProcess1", b.Html);
        string row = Row(b);
        // The note appears in the row in escaped form, with spaces and punctuation written as
        // escape sequences.
        Assert.StartsWith("<td>Approved</td><td>Start a process</td><td>Stage1</td><td>Ship_x0020_it_x002C__x0020_today_x0021_</td><td>", row);
        Assert.Contains(ProcessXml("Sales\\Returns", "Refund", "Sales\\Returns\\Refund"), row);

        Assert.Equal(new[] { "None Found" }, new Browser(site.EmptyUrl).Options);
    }

    [Fact]
    public void EditAction()
    {
        // Edit reopens the panel with the saved server, process and note.
        var b = new Browser(site.Url).Click("btnOK", "ddlProcesses", "1", "txtUserNote", "Ship it").Click("btnEdit");
        Assert.Equal("K2StartProcess", b.Page);
        Assert.Equal("localhost", b.Server);
        Assert.Equal("Sales\\Order", b.Selected);
        Assert.Equal("Ship it", b.Note);

        // Saving again replaces the action, so Row still finds a single row.
        b.Click("btnOK", "ddlProcesses", "2", "txtUserNote", "Leave it");
        Assert.True(b.Saved);
        Assert.Equal("pnlActions", b.Page);
        string row = Row(b);
        Assert.StartsWith("<td>Approved</td><td>Start a process</td><td>Stage1</td><td>Leave_x0020_it</td>", row);
        Assert.Contains(ProcessXml("HR", "Leave", "HR\\Leave"), row);
    }

    [Fact]
    public void Connect()
    {
        // The server takes its name in any case.
        var b = new Browser(site.Url).Click("btnConnect", "ddlProcesses", "1", "txtK2Server", "LOCALHOST");
        Assert.DoesNotContain("Could not connect", b.Html);
        // Connecting clears the selection that was posted along with it.
        Assert.Equal("", b.Selected);
        Assert.Equal(new[] { " - Select - ", "Sales\\Order", "HR\\Leave", "Sales\\Returns\\Refund" }, b.Options);

        b.Click("btnConnect", "txtK2Server", "nosuch");
        Assert.Contains("Could not connect to the server 'nosuch' on port 5252.", b.Html);
        Assert.False(b.Saved);
        Assert.Equal("K2StartProcess", b.Page);

        // Another server than K2Config.xml's: Connect changes the server, and OK saves it.
        b = new Browser(site.OtherUrl);
        // The page first connects to the server named in its own configuration, which this data
        // file does not serve.
        Assert.Contains("Could not connect to the server 'localhost' on port 5252.", b.Html);
        b.Click("btnConnect", "txtK2Server", "wf-prod");
        Assert.DoesNotContain("Could not connect", b.Html);
        Assert.Equal("wf-prod", b.Server);
        Assert.Equal(new[] { " - Select - ", "Billing\\Invoice" }, b.Options);
        // OK saves the connected server's name into the process XML.
        Assert.Contains(ProcessXml("Billing", "Invoice", "Billing\\Invoice", "wf-prod"), Row(b.Click("btnOK", "ddlProcesses", "1")));
    }

    [Fact]
    public void BackAndCancel()
    {
        var b = new Browser(site.Url).Click("btnBack");
        // Back from a new action goes to the action types panel; Cancel goes to the actions panel.
        Assert.Equal("pnlActionTypes", b.Page);
        Assert.Equal("pnlActions", new Browser(site.Url).Click("btnCancel").Page);

        // Back from an edited action goes to the back panel; neither saves.
        b = new Browser(site.Url).Click("btnOK", "ddlProcesses", "1").Click("btnEdit").Click("btnBack");
        Assert.Equal("pnlActions", b.Page);
        Assert.False(b.Saved);
    }

    [Fact]
    public void BadNote()
    {
        // A non-ASCII letter in the note is refused with a script alert. Nothing is saved, and
        // every typed value stays on the page.
        var b = new Browser(site.Url).Click("btnOK", "txtK2Server", "LOCALHOST", "ddlProcesses", "1", "txtUserNote", "Café");
        Assert.Contains("<script language='javascript'>alert('The Note field holds characters that are not allowed.');</script>", b.Html);
        Assert.False(b.Saved);
        Assert.Equal("K2StartProcess", b.Page);
        Assert.Empty(b.Actions);
        // What was typed is still there.
        Assert.Equal(new[] { "LOCALHOST", "Sales\\Order", "Café" }, new[] { b.Server, b.Selected, b.Note });

        // 8001 characters are refused, while exactly 8000 are accepted.
        b.Click("btnOK", "ddlProcesses", "1", "txtUserNote", new string('a', 8001));
        Assert.Contains("alert('The Note field is longer than 8000 characters.')", b.Html);
        Assert.Empty(b.Actions);

        Assert.True(b.Click("btnOK", "ddlProcesses", "1", "txtUserNote", new string('a', 8000)).Saved);
    }
}

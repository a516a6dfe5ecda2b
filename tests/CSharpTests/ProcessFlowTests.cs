/*
 * Tests the process flow runtime: loading a flow from XML text or a file, building one in code and
 * writing it back to XML, saving and restoring it as SOAP, rendering its HTML views, and finding
 * steps, targets and members by ID or status. FlowXml gives a two-step flow whose group members'
 * names and status dates let the property grid's string and date sorts be told apart. BuildFlow
 * gives a flow with nested, forwarded and redirected targets and with escalations. Describe
 * flattens a flow into one string so that whole trees can be compared. ProcessFlow.Runtime is
 * static, so the render tests set it before each use.
 */
using System;
using System.Globalization;
using System.IO;
using System.Runtime.Serialization;
using System.Threading;
using SourceCode.ProcessFlow2005.Runtime;
using SourceCode.ProcessFlow2005.Runtime.Collections.MemberArrayList;
using SourceCode.ProcessFlow2005.Runtime.Exceptions;
using SourceCode.SharePointWorkflowServices2005.ConfigObject;
using Xunit;

public class ProcessFlowTests
{
    /// <summary>
    /// Placeholder 0 takes the completion, either a number or Calculate, and placeholder 1 the
    /// escalation count; the escalation timestamp is fixed so that round trips can be checked.
    /// </summary>
    const string Settings = "<settings><name>Leave</name><completed>{0}</completed><escalated>{1}</escalated><escalatedtimestamp>2024-03-04T09:30:00</escalatedtimestamp></settings>";

    const string MemberAttributes = "action=\"none\" description=\"Check\" actionchanged=\"\" commentschanged=\"\" escalated=\"0\" escalatedtimestamp=\"\"";

    // One step with a group of three members (each with comments and a status date), then a pending user
    static string FlowXml(string completed)
    {
        // The group members are stored as Carl, Anna, Bert, with status dates falling in that
        // order. Document order, name order (Anna, Bert, Carl) and date order (Bert, Anna, Carl)
        // therefore all differ.
        return "<processflow>" + string.Format(Settings, completed, "0") + "<steps>"
            + "<step number=\"1\" name=\"Review\" description=\"Team review\" escalated=\"0\" escalatedtimestamp=\"\"><targets>"
            + "<target name=\"Team\" type=\"group\" description=\"Check\" status=\"finished\" action=\"none\" statuschanged=\"\" actionchanged=\"\" escalated=\"0\" escalatedtimestamp=\"\"><members>"
            + "<member name=\"Carl\" status=\"current\" comments=\"c3\" statuschanged=\"2024-01-03T00:00:00\" " + MemberAttributes + " />"
            + "<member name=\"Anna\" status=\"finished\" comments=\"c2\" statuschanged=\"2024-01-02T00:00:00\" " + MemberAttributes + " />"
            + "<member name=\"Bert\" status=\"finished\" comments=\"c1\" statuschanged=\"2024-01-01T00:00:00\" " + MemberAttributes + " />"
            + "</members></target></targets></step>"
            + "<step number=\"2\" name=\"Pay\" description=\"Payment\" escalated=\"0\" escalatedtimestamp=\"\"><targets>"
            + "<target name=\"\" type=\"user\" description=\"Pay\" status=\"pending\" action=\"none\" statuschanged=\"\" actionchanged=\"\" escalated=\"0\" escalatedtimestamp=\"\"><members>"
            + "<member name=\"Erin\" status=\"pending\" comments=\"\" statuschanged=\"\" " + MemberAttributes + " />"
            + "</members></target></targets></step></steps></processflow>";
    }

    // Built in code: a group with a member and a user under it, a forward and a redirect, escalations
    static ProcessFlow BuildFlow()
    {
        // Step numbers are given explicitly, and AddStep rejects a number already in use.
        ProcessFlow flow = new ProcessFlow("Expenses", 0);
        Step review = flow.AddStep("Review", "Team review", 1);
        Target team = review.AddTarget("Team", "Check the claim", Types.Group, Actions.None, Statuses.Current);
        team.AddMember("Alice", "Check", "Looks right", Actions.Approved, Statuses.Finished);
        team.AddMember("Bob", "Check", "", Actions.None, Statuses.Current);
        // A target nested under the group target; a user target gets a member of its own name, as
        // Describe shows.
        team.AddTarget("Frank", "Second check", Types.User, Actions.None, Statuses.Pending, "");
        Target carol = review.AddTarget("Carol", "Approve", Types.User, Actions.None, Statuses.Current, "");
        // Forwarding adds a target under the member and sets that member's status to Forwarded.
        carol.Members[0].AddForwarded("Dave", "Approve for Carol", Types.User, Actions.None, Statuses.Current);
        Target gina = flow.AddStep("Pay", "Payment", 2).AddTarget("Gina", "Pay", Types.User, Actions.None, Statuses.Current, "");
        // Redirecting takes a ready-made Target and sets the member's status to Redirected; a
        // Target built with false as its last argument is refused.
        gina.Members[0].AddRedirected(new Target("Hank", "Pay for Gina", Types.User, Actions.None, Statuses.Current, "", true));
        // One escalation on the review step and two on the flow, so their Escalated values read 1
        // and 2.
        review.Escalate();
        flow.Escalate();
        flow.Escalate();
        return flow;
    }

    static string Describe(ProcessFlow flow)
    {
        // The format is the flow name, then per step Number:Name/Escalated with its targets in
        // brackets. Each target is written as Type:Name, followed in parentheses by its members as
        // Name=Status,Action with their forward targets in braces, then by its child targets.
        string s = flow.Name + ";";
        foreach (Step step in flow.Steps)
        {
            s += step.Number + ":" + step.Name + "/" + step.Escalated + "[";
            foreach (Target t in step.Targets) s += Describe(t);
            s += "]";
        }
        return s;
    }

    static string Describe(Target t)
    {
        string s = t.Type + ":" + t.Name + "(";
        foreach (Member m in t.Members)
        {
            s += m.Name + "=" + m.Status + "," + m.Action + "{";
            foreach (Target f in m.Forwards) s += Describe(f);
            s += "}";
        }
        foreach (Target c in t.Targets) s += Describe(c);
        return s + ")";
    }

    static string Names(MemberArrayList members)
    {
        string s = "";
        foreach (Member m in members) s += m.Name + " ";
        return s.Trim();
    }

    [Fact]
    public void LoadsFromTextOrFileWithGivenOrCalculatedCompletion()
    {
        // false treats the first argument as XML text and true as a file path; a numeric completed
        // value is taken as given.
        ProcessFlow given = new ProcessFlow(FlowXml("40"), false);
        Assert.Equal("Leave", given.Name);
        Assert.Equal(40, given.Completed);
        Assert.Equal(2, given.Steps.Count);
        Assert.Equal("Carl Anna Bert", Names(given.Steps[0].Targets[0].Members));

        string path = Path.GetTempFileName();
        try
        {
            File.WriteAllText(path, FlowXml("Calculate"));
            // Two targets, the finished group and the pending user
            Assert.Equal(50, new ProcessFlow(path, true).Completed);
        }
        finally { File.Delete(path); }

        // Rejected inputs are a missing file, a flow without settings, settings without a name, a
        // blank name, a missing or non-numeric escalated count, a completion above 100, and
        // settings with no steps. Blank names, bad numbers and out-of-range completion raise
        // InvalidNodeException; a missing escalated element raises MissingAttributeException.
        Assert.Throws<ProcessFlow2005Exception>(() => new ProcessFlow("/no/such/flow.xml", true));
        Assert.Throws<ProcessFlow2005Exception>(() => new ProcessFlow("<processflow><steps/></processflow>", false));
        Assert.Throws<ProcessFlow2005Exception>(() => new ProcessFlow("<processflow><settings><escalated/></settings><steps/></processflow>", false));
        Assert.Throws<InvalidNodeException>(() => new ProcessFlow(FlowXml("40").Replace("<name>Leave</name>", "<name> </name>"), false));
        Assert.Throws<MissingAttributeException>(() => new ProcessFlow(FlowXml("40").Replace("<escalated>0</escalated>", ""), false));
        Assert.Throws<InvalidNodeException>(() => new ProcessFlow(FlowXml("40").Replace("<escalated>0</escalated>", "<escalated>x</escalated>"), false));
        Assert.Throws<InvalidNodeException>(() => new ProcessFlow(FlowXml("150"), false));
        Assert.Throws<ProcessFlow2005Exception>(() => new ProcessFlow("<processflow>" + string.Format(Settings, "5", "0") + "</processflow>", false));
    }

    [Fact]
    public void BuildsInCodeAndRoundTripsThroughXml()
    {
        ProcessFlow flow = BuildFlow();
        Assert.Throws<ProcessFlow2005Exception>(() => flow.AddStep("Again", "", 1));
        // Completed accepts only 0 to 100, so 101 is refused and 100 is set.
        Assert.Throws<InvalidValueException>(() => flow.Completed = 101);
        flow.Completed = 100;
        Assert.Equal(Statuses.Forwarded, flow.Steps[0].Targets[1].Members[0].Status);
        Assert.Equal(Statuses.Redirected, flow.Steps[1].Targets[0].Members[0].Status);
        Assert.Equal("Frank", flow.Steps[0].Targets[0].Targets[0].Members[0].Name);
        Assert.Throws<InvalidParameterException>(() => flow.Steps[1].Targets[0].Members[0].AddRedirected(new Target("Ivy", "", Types.User, Actions.None, Statuses.Current, "", false)));

        // Writing to XML and reading back must keep the whole tree, with its statuses, actions and
        // escalation counts.
        ProcessFlow back = new ProcessFlow(flow.ToXML(), false);
        Assert.Equal("Expenses;1:Review/1[Group:Team(Alice=Finished,Approved{}Bob=Current,None{}User:Frank(Frank=Pending,None{}))User:Carol(Carol=Forwarded,None{User:Dave(Dave=Current,None{})})]2:Pay/0[User:Gina(Gina=Redirected,None{User:Hank(Hank=Current,None{})})]", Describe(back));
        Assert.Equal(Describe(flow), Describe(back));
        Assert.Equal(2, back.Escalated);
        Assert.Equal(100, back.Completed);
    }

    [Fact]
    public void SavesAndRestoresFlowAndMemberAsSoap()
    {
        ProcessFlow flow = BuildFlow();
        Member dave = flow.Steps[0].Targets[1].Members[0].Forwards[0].Members[0];
        dave.Comments = "Grüße";
        // The SOAP round trip keeps Guids, so FindMember on the restored flow finds the forwarded
        // member by its old Guid, with its non-ASCII comment intact.
        ProcessFlow restored = ProcessFlow.CreateObject(flow.GetSerializedXML());
        Assert.Equal(Describe(flow), Describe(restored));
        Assert.Equal("Dave", restored.FindMember(dave.Guid).Name);
        Assert.Equal("Grüße", restored.FindMember(dave.Guid).Comments);
        Assert.Equal(2, restored.Escalated);
        Assert.Equal(flow.EscalatedTimeStamp, restored.EscalatedTimeStamp);

        // A single member restored on its own keeps its Guid, its status date and its link to the
        // member it was forwarded from.
        Member copy = Member.CreateObject(dave.GetSerializedXML());
        Assert.Equal(dave.Guid, copy.Guid);
        Assert.Equal(dave.StatusChanged, copy.StatusChanged);
        Assert.Equal("Carol", copy.ParentMember.Name);
        Assert.Equal("Grüße", copy.Comments);

        // Data of other types (a saved configuration, a framework object) is refused, not built
        Assert.Throws<SerializationException>(() => ProcessFlow.CreateObject(new Config().getSerializedXML()));
        Assert.Throws<SerializationException>(() => Member.CreateObject("<SOAP-ENV:Envelope xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\"><SOAP-ENV:Body><a1:Version id=\"ref-1\" xmlns:a1=\"http://schemas.microsoft.com/clr/ns/System\"><_Major>1</_Major><_Minor>2</_Minor><_Build>-1</_Build><_Revision>-1</_Revision></a1:Version></SOAP-ENV:Body></SOAP-ENV:Envelope>"));
    }

    [Fact]
    public void RoundTripsMarkupAndDatesThroughXmlAcrossCultures()
    {
        // Entities in the source text are decoded on load. The replacement of an empty
        // statuschanged followed by actionchanged matches only the two targets, because members
        // carry action right after their status date.
        ProcessFlow flow = new ProcessFlow(FlowXml("40").Replace("Leave", "R&amp;D &lt;Leave&gt;").Replace("\"Anna\"", "\"Anna &amp; Co\"")
            .Replace("statuschanged=\"\" actionchanged", "statuschanged=\"2024-01-05T00:00:00\" actionchanged"), false);
        Member anna = flow.Steps[0].Targets[0].Members[1];
        anna.Comments = "Fine & \"done\" <ok>";
        anna.VisibleProperties.Add("Cost", "< 5 & > 2");
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        try
        {
            // The flow is written under German culture and read under US culture, so dates must be
            // written in a culture-independent format to come back equal.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            string xml = flow.ToXML();
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            ProcessFlow back = new ProcessFlow(xml, false);
            Member m = back.Steps[0].Targets[0].Members[1];
            Assert.Equal("R&D <Leave>", back.Name);
            Assert.Equal("Anna & Co", m.Name);
            Assert.Equal(anna.Comments, m.Comments);
            // A visible property added in code round-trips with its markup characters.
            Assert.Equal("< 5 & > 2", m.VisibleProperties["Cost"]);
            Assert.Equal(new DateTime(2024, 1, 2), m.StatusChanged);
            Assert.Equal(new DateTime(2024, 1, 5), back.Steps[0].Targets[0].StatusChanged);
            Assert.Equal(new DateTime(2024, 3, 4, 9, 30, 0), back.EscalatedTimeStamp);
        }
        finally { Thread.CurrentThread.CurrentCulture = culture; }
    }

    [Fact]
    public void RendersProcessViewWithAndWithoutProgress()
    {
        ProcessFlow flow = BuildFlow();
        flow.Completed = 40;
        flow.WFTitle = "Claim 7 & 8";
        // The sixth AddTarget argument is rendered in its own cell, escaped like the name and
        // description.
        flow.Steps[1].AddTarget("Ivy & Co", "Pay <all>", Types.User, Actions.None, Statuses.Pending, "Tom & Jerry").Members[0].VisibleProperties.Add("Note", "\"A\" & B");
        flow.Steps[1].AddTarget(new Target("Jo", "", Types.User, Actions.None, Statuses.Pending, "", false));
        // Runtime is static and shared; with it on, the view shows a progress bar and a
        // percentage.
        ProcessFlow.Runtime = true;
        string html = flow.RenderProcessViewHTMLDocument();
        Assert.StartsWith("<html>", html);
        Assert.Contains("Process Flow: Claim 7 &amp; 8", html);
        Assert.Contains(">Ivy &amp; Co</span>", html);
        Assert.Contains("<td>Pay &lt;all&gt;</td>", html);
        Assert.Contains("<td>Tom &amp; Jerry</td>", html);
        Assert.Contains("<td>&quot;A&quot; &amp; B</td>", html);
        // At 40 percent the bar cell is 40% wide and is followed by a filler cell.
        Assert.Contains("width=\"40%\">40%</td><td>&nbsp;</td>", html);
        Assert.Contains("title=\"Escalated 2 time(s)\"", html);   // the flow
        Assert.Contains("title=\"Escalated 1 time(s)\"", html);   // the step
        Assert.Contains(">Team</span>", html);
        Assert.Contains("images/explorer1.gif", html);             // Alice, then Bob last
        Assert.Contains("images/explorer2.gif", html);
        Assert.Contains("images\\current-user-forward.gif", html);
        Assert.Contains(">Dave</span>", html);
        Assert.Contains("images\\current-user-redirect.gif", html);
        Assert.Contains(">Hank</span>", html);
        Assert.Contains("function ShowHide(", html);
        Assert.DoesNotContain("[*", html);

        // At 100 the filler cell is dropped; at 0 the bar still shows 1%.
        flow.Completed = 100;
        Assert.DoesNotContain("&nbsp;</td></tr></table>", flow.RenderProcessViewHTML());
        flow.Completed = 0;
        Assert.Contains(">1%<", flow.RenderProcessViewHTML());

        // With Runtime off, no percentage cells are rendered, but the redirected target still is.
        ProcessFlow.Runtime = false;
        html = flow.RenderProcessViewHTML();
        Assert.DoesNotContain("%</td>", html);
        Assert.Contains(">Hank</span>", html);
        Assert.DoesNotContain("[*", html);
    }

    [Fact]
    public void RendersPropertyGridSortedByStringOrDate()
    {
        ProcessFlow flow = new ProcessFlow(FlowXml("40").Replace("\"c2\"", "\"c2 &lt;ok&gt;\""), false);
        // A grid titled Tasks whose rows show each member's comments attribute under the label
        // Comments, with three columns read from the name, statuschanged and status attributes.
        PropertyGridSettings settings = new PropertyGridSettings("Tasks", "Comments", "comments")
            .AddHeading("Who", "name").AddHeading("Since", "statuschanged").AddHeading("State", "status");

        // The heading flag decides whether the grid title is rendered.
        flow.RenderPropertyGridHeading = true;
        // Sorting column 0 as strings orders the rows by name: Anna, Bert, Carl.
        settings.SetSortDetails(0, PropertyRow.SortByType.String);
        string html = flow.RenderProcessViewPropertyHTMLDocument(settings);
        Assert.StartsWith("<html>", html);
        Assert.Contains(">Tasks</span>", html);
        Assert.Contains(">Who</span></td><td class=\"PF2005-Properties.Heading-Cell\"><span class=\"PF2005-Properties.Heading-Font\">Since</span>", html);
        Assert.Contains("<b>Comments:</b> c2 &lt;ok&gt;", html);
        Assert.Contains(">Finished&nbsp;</span>", html);
        Assert.DoesNotContain(">Pay</span>", html);   // Erin has no comments: the step shows no rows
        Assert.DoesNotContain("[*", html);
        Assert.True(html.IndexOf(">Anna&") < html.IndexOf(">Bert&") && html.IndexOf(">Bert&") < html.IndexOf(">Carl&"));

        flow.RenderPropertyGridHeading = false;
        // Sorting column 1 as dates orders the rows by status date: Bert, Anna, Carl.
        settings.SetSortDetails(1, PropertyRow.SortByType.Date);
        html = flow.RenderProcessViewPropertyGrid(settings);
        Assert.DoesNotContain(">Tasks</span>", html);
        Assert.DoesNotContain("[*", html);
        Assert.True(html.IndexOf(">Bert&") < html.IndexOf(">Anna&") && html.IndexOf(">Anna&") < html.IndexOf(">Carl&"));
    }

    [Fact]
    public void FindsByGuidAndStatusAndRecalculatesCompletion()
    {
        ProcessFlow flow = BuildFlow();
        Step pay = flow.Steps[1];
        Target dave = flow.Steps[0].Targets[1].Members[0].Forwards[0];
        Target frank = flow.Steps[0].Targets[0].Targets[0];
        // Searches reach nested targets, forwarded targets and their members; unknown IDs give
        // null.
        Assert.Same(pay, flow.FindStep(pay.Guid));
        Assert.Same(dave, flow.FindTarget(dave.Guid));
        Assert.Same(frank, flow.FindTarget(frank.Guid));
        Assert.Same(frank.Members[0], flow.FindMember(frank.Members[0].Guid));
        Assert.Same(dave.Members[0], flow.FindMember(dave.Members[0].Guid));
        Assert.Null(flow.FindStep("none"));
        Assert.Null(flow.FindTarget("none"));
        Assert.Null(flow.FindMember("none"));
        // Current members come back in tree order: the group's Bob, the forwarded Dave, then the
        // redirected Hank. Members that were forwarded or redirected no longer count as current.
        Assert.Equal("Bob Dave Hank", Names(flow.FindMembers(Statuses.Current)));
        Assert.Equal("Frank", Names(flow.FindMembers(Statuses.Pending)));

        // Targets: Team, Frank, Carol, Dave, Gina, Hank; pending or current: Team, Frank, Carol, Dave, Gina, Hank
        flow.RecalculateCompleted();
        // None of the six targets is finished yet, so completion is 0.
        Assert.Equal(0, flow.Completed);
        frank.Status = Statuses.Finished;
        dave.Status = Statuses.Finished;
        flow.RecalculateCompleted();
        // Two of six targets are finished: 200 / 6 is 33.3, reported as 33.
        Assert.Equal(33, flow.Completed);
    }

    [Fact]
    public void RendersTheProcessUserViewOfAConfig()
    {
        Config config = new Config();
        config.Settings.Title = "Contract approval";
        Stage legal = new Stage();
        legal.Title = "Legal"; legal.Number = 1; legal.Type = "serial";
        legal.DestinationObjects.Add(Dest("alice", "user"));
        legal.DestinationObjects.Add(Dest("Lawyers", "group"));
        config.Stages.Add(legal);
        Stage finance = new Stage();
        finance.Title = "Finance"; finance.Number = 2; finance.Type = "parallel";
        finance.DestinationObjects.Add(Dest("Accountants", "group"));
        finance.DestinationObjects.Add(Dest("bob", "user"));
        config.Stages.Add(finance);

        // The user view XML of a Config loads as a flow. User destinations become unnamed User
        // targets with one Pending member; groups become named Group targets without members.
        ProcessFlow flow = new ProcessFlow(config.ProcessUserViewXML, false);
        Assert.Equal("Contract approval;1:Legal/0[User:(alice=Pending,None{}Group:Lawyers())]2:Finance/0[Group:Accountants()User:(bob=Pending,None{})]", Describe(flow));

        ProcessFlow.Runtime = true;
        string html = flow.RenderProcessViewHTMLDocument();
        Assert.Contains(">alice</span>", html);
        Assert.Contains(">Lawyers</span>", html);
        Assert.Contains("images\\Down-Arrow.gif", html);           // Lawyers follow alice in the serial stage
        Assert.Contains(">Accountants</span>", html);
        // The group in the parallel stage shows the pending-group image.
        Assert.Contains("images/pending-group.gif", html);
        Assert.DoesNotContain("[*", html);
    }

    static DestObject Dest(string name, string type)
    {
        DestObject d = new DestObject();
        d.Name = name; d.Type = type; d.Instruction = "Review as " + name;
        return d;
    }
}

/*
 * Exercises the configuration object model: how its collections number, replace and remove
 * entries, the XML each part writes and reads back, the SOAP save and restore of a whole Config,
 * and the process user view XML built from its stages. Most tests start from TwoStageConfig, which
 * has a serial stage, a parallel stage, one approval action and one declined action. Entry orders
 * are compared through Orders, which lists each entry's unique ID followed by its order. The error
 * tests pin the exact exception types that bad XML and foreign SOAP data produce.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Xml;
using SourceCode.SharePointWorkflowServices2005.ConfigObject;
using Xunit;
using Action = SourceCode.SharePointWorkflowServices2005.ConfigObject.Action;

public class ConfigObjectTests
{
    /// <summary>
    /// Serializable but not part of the configuration model; CreateObjectRefusesForeignTypes slips
    /// one into a Config to check that restoring refuses it.
    /// </summary>
    [Serializable]
    public class ForeignPart { public string Name = "x"; }

    /// <summary>
    /// An order of -1 asks the collection to append the destination at the end; any other value is
    /// kept only while no entry holds it.
    /// </summary>
    static DestObject Dest(string name, string type, int order = -1)
    {
        DestObject d = new DestObject();
        d.Name = name; d.Type = type; d.Order = order;
        d.ADName = "DOMAIN\\" + name; d.email = name + "@example.org"; d.Instruction = "Review " + name;
        return d;
    }

    /// <summary>
    /// Destinations are added in argument order, so with -1 their orders follow that order.
    /// </summary>
    static Stage NewStage(string title, string type, int number, params DestObject[] dests)
    {
        Stage s = new Stage();
        s.Title = title; s.Type = type; s.Number = number;
        foreach (DestObject d in dests) s.DestinationObjects.Add(d);
        return s;
    }

    // A serial stage (a user, then a group) and a parallel stage (a group and a user)
    static Config TwoStageConfig()
    {
        Config c = new Config();
        c.Settings.Title = "Contract approval";
        c.Settings.Stages = 2;
        // Escalation set on the configuration's settings, written under cSetting;
        // XmlKeepsMarkupCharactersAndEscalations reads its Days back.
        c.Settings.Escalation.Enabled = true;
        c.Settings.Escalation.Days = 2;
        c.Stages.Add(NewStage("Legal", "serial", -1, Dest("alice", "user"), Dest("Lawyers", "group")));
        Stage finance = NewStage("Finance", "parallel", -1, Dest("Accountants", "group"), Dest("bob", "user"));
        // Only Hours is set on this stage's own escalation, so its Enabled stays false, as
        // WritesXmlAndReadsPartsBack checks after the round trip.
        finance.Escalation.Hours = 4;
        c.Stages.Add(finance);
        Action ok = new Action(); ok.Name = "Publish"; ok.Type = ActionTypes.Approved;
        Action no = new Action(); no.Name = "Notify"; no.Type = ActionTypes.Declined;
        c.ApprovalActions.Add(ok);
        c.DeclinedActions.Add(no);
        return c;
    }

    static XmlDocument Load(string xml)
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(xml);
        return doc;
    }

    /// <summary>
    /// Writes each entry as its UniqueID immediately followed by its order, in storage order rather
    /// than sorted. For example, a stage titled Legal of type serial at order 0 gives
    /// "Legal_serial0".
    /// </summary>
    static string Orders(ConfigCollectionBase col)
    {
        StringBuilder sb = new StringBuilder();
        foreach (ISortableObject o in col) sb.Append(o.UniqueID()).Append(o.getOrder()).Append(' ');
        return sb.ToString().Trim();
    }

    [Fact]
    public void BuildsTwoStageConfiguration()
    {
        Config c = TwoStageConfig();

        // Both stages were given -1, so the collection numbered them 0 and 1 in the order they
        // were added.
        Assert.Equal("Legal_serial0 Finance_parallel1", Orders(c.Stages));
        Assert.Equal("alice0 Lawyers1", Orders(c.Stages.Item(0).DestinationObjects));
        Assert.Equal(4, c.Stages.Item(1).Escalation.Hours);
        Assert.Equal(ActionTypes.Declined, c.DeclinedActions.Item(0).Type);
        // A new Config already holds a source library of type SourceSPS.
        Assert.Equal("SourceSPS", c.SourceDocumentLibrary.Type);
    }

    [Fact]
    public void WritesXmlAndReadsPartsBack()
    {
        Config c = TwoStageConfig();
        string xml = c.getXML();

        Assert.StartsWith("<Configuration><cSetting><CanExtend>False</CanExtend><Title>Contract approval</Title>", xml);
        Assert.Contains("<ApprovalActions><Action><Type>Approved</Type><ActionBase></ActionBase><Name>Publish</Name>", xml);
        Assert.Contains("<DeclinedActions><Action><Type>Declined</Type>", xml);
        // The first stage is written with Number 0, the value the collection gave it, and with an
        // empty Description element because none was set.
        Assert.Contains("<Stages><Stage><Number>0</Number><Type>serial</Type><Title>Legal</Title><Description></Description><DestObjects><DestObject><Name>alice</Name>", xml);
        Assert.EndsWith("</Stage></Stages></Configuration>", xml);

        // Reading the Finance stage's escalation back keeps Hours 4, leaves Enabled false and
        // gives an empty string, not null, for EscalationName.
        Escalation e = Escalation.createFromXML(c.Stages.Item(1).Escalation.getXML());
        Assert.Equal(4, e.Hours);
        Assert.False(e.Enabled);
        Assert.Equal("", e.EscalationName);

        DocumentLibrary dl = new DocumentLibrary("Publish");
        dl.SPSSite = "/sites/legal"; dl.Overwrite = true;
        DocumentLibrary back = DocumentLibrary.GetDocumentLibrary(dl.getXML());
        Assert.Equal("Publish", back.Type);
        Assert.Equal("/sites/legal", back.SPSSite);
        Assert.True(back.Overwrite);
    }

    [Fact]
    public void SavesAsSoapAndRestores()
    {
        Config c = TwoStageConfig();
        string soap = c.getSerializedXML();

        // Restoring from SOAP must reproduce the same getXML text and keep the destination IDs
        // rather than generating new ones.
        Config back = Config.createObject(soap);
        Assert.Equal(c.getXML(), back.getXML());
        Assert.Equal(((DestObject)((IList)c.Stages.Item(0).DestinationObjects)[0]).ID, ((DestObject)((IList)back.Stages.Item(0).DestinationObjects)[0]).ID);

        MemoryStream ms = new MemoryStream();
        c.getSerializedBinary(ms);
        // The binary variant writes the same SOAP text to the stream; decoded as ASCII it equals
        // getSerializedXML's string for this all-ASCII configuration.
        Assert.Equal(soap, Encoding.ASCII.GetString(ms.ToArray()));
    }

    [Fact]
    public void ProcessUserViewXmlHasSerialAndParallelSteps()
    {
        XmlDocument doc = Load(TwoStageConfig().ProcessUserViewXML);

        Assert.Equal("Contract approval", doc.SelectSingleNode("/processuserviewxml/settings/name").InnerText);
        XmlNodeList steps = doc.SelectNodes("/processuserviewxml/steps/step");
        Assert.Equal(2, steps.Count);
        Assert.Equal("Legal", steps[0].Attributes["name"].Value);
        // Step numbers in the user view are the stage numbers, so the second stage shows 1.
        Assert.Equal("1", steps[1].Attributes["number"].Value);

        // serial: each target nests the next one
        XmlNode user = steps[0].SelectSingleNode("targets/target");
        Assert.Equal("user", user.Attributes["type"].Value);
        Assert.Equal("alice", user.SelectSingleNode("members/member/@name").Value);
        Assert.Equal("DOMAIN\\alice", user.SelectSingleNode("members/member/hiddenproperties/property[@name='ADName']").InnerText);
        XmlNode group = user.SelectSingleNode("targets/target");
        Assert.Equal("Lawyers", group.Attributes["name"].Value);
        // The group's place in the serial chain travels as a hidden Order property: 1, after the
        // user at 0.
        Assert.Equal("1", group.SelectSingleNode("hiddenproperties/property[@name='Order']").InnerText);

        // parallel: all targets side by side
        XmlNodeList targets = steps[1].SelectNodes("targets/target");
        Assert.Equal(2, targets.Count);
        Assert.Equal("Accountants", targets[0].Attributes["name"].Value);
        Assert.Equal("bob", targets[1].SelectSingleNode("members/member/@name").Value);
        // The stage type is carried as a hidden property as well.
        Assert.Equal("parallel", steps[1].SelectSingleNode("hiddenproperties/property[@name='Type']").InnerText);
    }

    [Fact]
    public void ProcessUserViewXmlStageTypes()
    {
        Config c = new Config();
        c.Stages.Add(NewStage("Upper", "PARALLEL", -1, Dest("ann", "user")));
        c.Stages.Add(NewStage("Empty", "serial", -1));
        c.Stages.Add(NewStage("Other", "custom", -1, Dest("joe", "user")));
        XmlNodeList steps = Load(c.ProcessUserViewXML).SelectNodes("//step");

        // Stage types are matched without regard to case, so PARALLEL still yields targets. An
        // empty serial stage gets no targets element at all, and neither does a stage of unknown
        // type, even though it has a destination.
        Assert.Equal("ann", steps[0].SelectSingleNode("targets/target/members/member/@name").Value);
        Assert.Null(steps[1].SelectSingleNode("targets"));
        Assert.Null(steps[2].SelectSingleNode("targets"));
    }

    [Fact]
    public void AddOrdersAndReplacesByUniqueId()
    {
        DestObjectCollection col = new DestObjectCollection();
        col.Add(Dest("a", "user"));        // -1: last
        col.Add(Dest("b", "user"));        // -1: last
        col.Add(Dest("c", "user", 5));     // free order: kept
        col.Add(Dest("d", "user", 1));     // taken: last
        // d asked for order 1, which b already holds, so it goes last at the current count, 3; c
        // keeps its free order 5.
        Assert.Equal("a0 b1 c5 d3", Orders(col));

        col.Resort();
        // Resort reorders storage by order without changing any order, so d (3) moves ahead of c
        // (5).
        Assert.Equal("a0 b1 d3 c5", Orders(col));

        // same name replaces: the old one goes, later ones move up, the new one goes last
        DestObject b2 = Dest("b", "group");
        col.Add(b2);
        Assert.Equal(4, col.Count);
        // Trace: b at order 1 is removed and every order above 1 drops by one (d 3 to 2, c 5 to
        // 4). The new b then takes the count of remaining entries, 3, and is stored last.
        Assert.Equal("a0 d2 c4 b3", Orders(col));
        Assert.Same(b2, ((IList)col)[3]);
        col.Resort();
        Assert.Equal("a0 d2 b3 c4", Orders(col));

        // actions and stages use the same rules (Name, Title_Type)
        ActionsCollection acts = new ActionsCollection();
        Action x = new Action(); x.Name = "x"; x.Order = 0;
        Action y = new Action(); y.Name = "x"; y.Order = 0;
        acts.Add(x); acts.Add(y);
        // Actions are keyed by Name, so the second x replaces the first and is the only entry
        // left.
        Assert.Same(y, Assert.Single(acts));
        StageCollection stages = new StageCollection("Stages");
        stages.Add(NewStage("s", "serial", -1));
        stages.Add(NewStage("s", "parallel", -1));
        // Stages are keyed by Title_Type, so the same title with a different type adds a second
        // stage.
        Assert.Equal("s_serial0 s_parallel1", Orders(stages));
    }

    [Fact]
    public void RemoveRenumbersLaterEntries()
    {
        DestObjectCollection col = new DestObjectCollection();
        DestObject a = Dest("a", "user"), b = Dest("b", "user"), c = Dest("c", "user");
        col.Add(a); col.Add(b); col.Add(c);

        // Removing by ID drops b and renumbers c from 2 to 1; an unknown ID changes nothing.
        col.Remove(b.ID);
        Assert.Equal("a0 c1", Orders(col));
        col.Remove("no such id");
        Assert.Equal(2, col.Count);

        // Removing by object matches on UniqueID, which is the name here, so a group called a
        // removes the user a.
        col.Remove((ISortableObject)Dest("a", "group"));   // by UniqueID
        Assert.Equal("c0", Orders(col));

        col.Add(Dest("d", "user"));
        ConfigCollectionBase byIndex = col;
        // Through the base class, Remove(int) is by index: index 0 takes c out and d becomes 0.
        // With one entry left, index 1 and index -1 both throw a plain Exception.
        byIndex.Remove(0);
        Assert.Equal("d0", Orders(col));
        Exception ex = Assert.Throws<Exception>(() => byIndex.Remove(1));
        Assert.Equal("Cannot remove, index out of bounds!", ex.Message);
        Assert.Throws<Exception>(() => byIndex.Remove(-1));
    }

    [Fact]
    public void StageCollectionRemovesByNumberNotIndex()
    {
        StageCollection stages = new StageCollection();
        stages.Add(NewStage("A", "serial", 1));
        stages.Add(NewStage("B", "serial", 0));
        stages.Add(NewStage("C", "serial", 2));

        // StageCollection.Remove(int) takes a stage number. A, B and C asked for free orders 1, 0
        // and 2, so Remove(0) drops B rather than the first-added A, and A and C move down to 0
        // and 1. A number no stage holds, such as 7, removes nothing.
        stages.Remove(0);
        Assert.Equal("A_serial0 C_serial1", Orders(stages));
        stages.Remove(7);
        Assert.Equal(2, stages.Count);
    }

    [Fact]
    public void DocumentLibraryCollectionFindsByType()
    {
        DocumentLibraryCollection libs = new DocumentLibraryCollection();

        // A new collection already holds the SourceSPS library; Item finds a library by type and
        // gives null when none has it.
        Assert.Same(Assert.Single(libs), libs.Item("SourceSPS"));
        Assert.Null(libs.Item("Publish"));
        Assert.Equal("SourceSPS", Load(libs.getXML()).SelectSingleNode("/PublishLocations/DocumentLibrary/Type").InnerText);
        // Remove(0) is by index here and empties the collection.
        libs.Remove(0);
        Assert.Empty(libs);
    }

    [Fact]
    public void CollectionsWriteTheirRootAndItems()
    {
        // An empty collection writes just its root element.
        Assert.Equal("<Stages></Stages>", new StageCollection().getXML());

        ReportsCollection reports = new ReportsCollection();
        Report a = new Report(); a.Name = "Open";
        Report b = new Report(); b.Name = "Late";
        reports.Add(a); reports.Add(b);
        Assert.Equal(2, Load(reports.getXML()).SelectNodes("/Reports/Report/Name").Count);
    }

    [Fact]
    public void XmlKeepsMarkupCharactersAndEscalations()
    {
        Config c = TwoStageConfig();
        // Markup characters in every text field must come back unchanged once the XML is parsed,
        // so each writer has to escape them.
        c.Settings.Title = "R&D <new>";
        Stage legal = c.Stages.Item(0);
        legal.Title = "Q&A"; legal.Description = "\"fast\" & <safe>";
        DestObject alice = (DestObject)((IList)legal.DestinationObjects)[0];
        alice.Name = "Smith & Co"; alice.Instruction = "a < b";
        alice.Escalation.EscalationMessage = "Late & <urgent>";
        c.Stages.Item(1).Escalation.EscalationName = "<Boss>";
        // An action's SerializedXML holds a whole XML document as text; it is written escaped and
        // recovered through InnerText.
        c.ApprovalActions.Item(0).SerializedXML = new DocumentLibrary("Publish").getXML();

        XmlDocument doc = Load(c.getXML());
        Assert.Equal("R&D <new>", doc.SelectSingleNode("/Configuration/cSetting/Title").InnerText);
        // The settings escalation appears as an Escalation element nested inside the settings' own
        // Escalation element.
        Assert.Equal("2", doc.SelectSingleNode("/Configuration/cSetting/Escalation/Escalation/Days").InnerText);
        Assert.Equal("SourceSPS", doc.SelectSingleNode("/Configuration/DocumentLibrary/Type").InnerText);
        Assert.Equal("Q&A", doc.SelectSingleNode("//Stage/Title").InnerText);
        Assert.Equal("\"fast\" & <safe>", doc.SelectSingleNode("//Stage/Description").InnerText);
        Assert.Equal("Late & <urgent>", doc.SelectSingleNode("//DestObject/Escalation/Escalation/EscalationMessage").InnerText);
        Assert.Equal("<Boss>", Escalation.createFromXML(c.Stages.Item(1).Escalation.getXML()).EscalationName);
        Assert.Equal("Publish", DocumentLibrary.GetDocumentLibrary(doc.SelectSingleNode("//SerializedXML").InnerText).Type);

        XmlNode step = Load(c.ProcessUserViewXML).SelectSingleNode("//step");
        Assert.Equal("Q&A", step.Attributes["name"].Value);
        Assert.Equal("\"fast\" & <safe>", step.Attributes["description"].Value);
        Assert.Equal("Smith & Co", step.SelectSingleNode("targets/target/members/member/@name").Value);
        Assert.Equal("a < b", step.SelectSingleNode("targets/target/@description").Value);
    }

    [Fact]
    public void SoapKeepsNonAsciiLetters()
    {
        Config c = TwoStageConfig();
        c.Settings.Title = "Café Zürich";
        string soap = c.getSerializedXML();

        // The SOAP text keeps accented letters as they are, and restoring returns them unchanged.
        Assert.Contains("Café Zürich", soap);
        Assert.Equal("Café Zürich", Config.createObject(soap).Settings.Title);
    }

    [Fact]
    public void ReadingPartsRejectsBadXml()
    {
        // only the elements given are set
        Escalation e = Escalation.createFromXML("<Escalation><Days>3</Days><Repeated>True</Repeated></Escalation>");
        Assert.Equal(3, e.Days);
        Assert.True(e.Repeated);
        // EscalationMessage was not in the XML, so it stays null.
        Assert.Null(e.EscalationMessage);

        // A value that does not parse as a number fails with a FormatException that reaches the
        // caller wrapped in TargetInvocationException. An element with no matching property throws
        // NullReferenceException, and malformed XML surfaces as XmlException.
        TargetInvocationException bad = Assert.Throws<TargetInvocationException>(() => Escalation.createFromXML("<Escalation><Days>three</Days></Escalation>"));
        Assert.IsType<FormatException>(bad.InnerException);
        Assert.Throws<NullReferenceException>(() => Escalation.createFromXML("<Escalation><Weeks>1</Weeks></Escalation>"));
        Assert.Throws<XmlException>(() => Escalation.createFromXML("<Escalation><Days>"));

        // GetDocumentLibrary refuses a Library root element with InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => DocumentLibrary.GetDocumentLibrary("<Library><Type>x</Type></Library>"));
    }

    [Fact]
    public void CreateObjectRefusesForeignTypes()
    {
        Config withForeign = TwoStageConfig();
        ((IList)withForeign.ApprovalActions).Add(new ForeignPart());
        SerializationException ex = Assert.Throws<SerializationException>(() => Config.createObject(withForeign.getSerializedXML()));
        Assert.Equal("Unexpected type in configuration data: ConfigObjectTests+ForeignPart", ex.Message);

        Config withUri = new Config();
        ((IList)withUri.Stages).Add(new Uri("http://localhost/"));
        Assert.Throws<SerializationException>(() => Config.createObject(withUri.getSerializedXML()));

        // a SOAP text that holds no Config
        string notConfig = "<SOAP-ENV:Envelope xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:SOAP-ENC=\"http://schemas.xmlsoap.org/soap/encoding/\">"
            + "<SOAP-ENV:Body><SOAP-ENC:string id=\"ref-1\">text</SOAP-ENC:string></SOAP-ENV:Body></SOAP-ENV:Envelope>";
        // A well-formed SOAP text whose root object is a string deserializes, but casting the
        // result to Config throws InvalidCastException.
        Assert.Throws<InvalidCastException>(() => Config.createObject(notConfig));
    }
}

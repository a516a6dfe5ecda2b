Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports SourceCode.K2SPUtilities
Imports Xunit

' The jobs of SPSUtilities: task XML, forms, attachment fields, temp files, the
' list web service of the stand-in site, and the configuration files beside the assembly.
Public Class SPSUtilitiesTests
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each Fact, so every test gets its own
    ''' SPSUtilities and no state carries over between tests through this field.
    ''' </summary>
    Private ReadOnly Utilities As New SPSUtilities

    ''' <summary>
    ''' LoadXml throws on malformed text, so each test that passes a result through Load also checks
    ''' that the result is well-formed XML.
    ''' </summary>
    Private Shared Function Load(ByVal Xml As String) As XmlDocument
        Dim document As New XmlDocument
        document.LoadXml(Xml)
        Return document
    End Function

    ''' <summary>
    ''' The XPath is evaluated relative to the node passed in; when nothing matches,
    ''' SelectSingleNode returns Nothing and the test fails with a NullReferenceException instead of
    ''' an assertion message.
    ''' </summary>
    Private Shared Function Text(ByVal Document As XmlNode, ByVal XPath As String) As String
        Return Document.SelectSingleNode(XPath).InnerText
    End Function

    ''' <summary>
    ''' The first call checks for seven Item elements, for "/Default.aspx" appended to the site
    ''' argument, for process and activity names trimmed of surrounding spaces (" Order " becomes
    ''' "Order"), and for the number 12 written as the Assigned To text. The second call passes
    ''' ampersands and angle brackets, so their parsed text must match the input exactly.
    ''' </summary>
    <Fact()> Public Sub CreateTaskXmlAndCodeLineItem()
        Dim task As XmlDocument = Load(Utilities.CreateTaskXML("Approve order", "http://sps/sites/orders", "http://sps/tasks/1", "High", 12, "Open", " Order ", " Approve "))
        Assert.Equal(7, task.SelectNodes("ListItems/Item").Count)
        Assert.Equal("http://sps/sites/orders/Default.aspx", Text(task, "ListItems/Item[@Name='Workspace']"))
        Assert.Equal("Order|Approve|12", Text(task, "ListItems/Item[@Name='K2.net Process']") & "|" & Text(task, "ListItems/Item[@Name='K2.net Activity']") & "|" & Text(task, "ListItems/Item[@Name='Assigned To']"))
        Dim marked As XmlDocument = Load(Utilities.CreateTaskXML("Tom & Jerry <draft>", "http://sps/a&b", "http://sps/tasks?id=1&view=2", "High", 12, "Open", "Orders & Returns", "Approve"))
        Assert.Equal("Tom & Jerry <draft>|http://sps/tasks?id=1&view=2|http://sps/a&b/Default.aspx|Orders & Returns", String.Join("|", _
            New String() {"Title", "Task Link", "Workspace", "K2.net Process"}.Select(Function(n) Text(marked, "ListItems/Item[@Name='" & n & "']"))))
        ' Level 3 produces two tabs, so the indent is one tab fewer than the level, and every line
        ' ends in CRLF; level 1 has no indent, and level 0 is rejected.
        Assert.Equal(vbTab & vbTab & "x = 1" & vbCrLf, Utilities.CodeLineItem("x = 1", 3))
        Assert.Equal("x" & vbCrLf, Utilities.CodeLineItem("x", 1))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Utilities.CodeLineItem("x", 0))
    End Sub

    <Fact()> Public Sub UpdateDocumentWithViewFillsTheK2Block()
        ' Instance 7 has one completed activity and one active activity, and the instance's
        ' Originator attribute is the user that the view flow reports for the active step.
        ServerTestData.WriteData("<Instances><Instance ID='7' ProcID='1' Folio='Order 7' Status='1' Originator='DEMO\Ben' StartDate='2024-03-04T10:00:00'>" & _
            "<Activity ID='1' Name='Submit' Status='Completed' StartDate='2024-03-04T10:00:00' FinishDate='2024-03-04T10:30:00'/>" & _
            "<Activity ID='2' Name='Approve' Status='Active' StartDate='2024-03-04T10:30:00'/></Instance></Instances>")
        ' The _K2 block sits one level under the root, and its connection string names the host
        ' and port that ServerTestData writes into the data file.
        Dim form As String = "<order><_K2><DocumentView/><SN/><ConnectionString>k2server=localhost;port=5252</ConnectionString><ViewFlowData/>" & _
            "<CreateViewFlowLink/><UseChachedViewFlowData/><DestinationUser/><DisableSubmitButtonDestination/></_K2></order>"
        ' An empty connection argument and "Integrated=True" must produce identical blocks, so
        ' both pass through the same assertions.
        For Each connection As String In New String() {"", "Integrated=True"}
            Dim k2 As XmlNode = Load(Utilities.UpdateDocumentWithView(form, "Approve", "7_12", 7, connection, "DEMO\Anna", True, True)).SelectSingleNode("order/_K2")
            ' The expected text holds three "True" values, one for each of
            ' DisableSubmitButtonDestination, CreateViewFlowLink and UseChachedViewFlowData,
            ' although the call passes only two Boolean arguments.
            Assert.Equal("Approve|7_12|DEMO\Anna|True|True|True", String.Join("|", Text(k2, "DocumentView"), Text(k2, "SN"), Text(k2, "DestinationUser"), _
                Text(k2, "DisableSubmitButtonDestination"), Text(k2, "CreateViewFlowLink"), Text(k2, "UseChachedViewFlowData")))
            ' ViewFlowData is stored encoded with XmlConvert, so it has to be decoded before it
            ' parses as a processflow document.
            Dim flow As XmlDocument = Load(XmlConvert.DecodeName(Text(k2, "ViewFlowData")))
            ' The instance folio becomes the flow name, and each activity becomes one step. A
            ' completed activity is marked Finished on its target, while an active activity is
            ' marked Current on its member, which is named after the originator.
            Assert.Equal("Order 7", Text(flow, "processflow/settings/name"))
            Assert.Equal(2, flow.SelectNodes("processflow/steps/step").Count)
            Assert.Equal("Finished", flow.SelectSingleNode("processflow/steps/step[@name='Submit']/targets/target/@status").Value)
            Assert.Equal("Current", flow.SelectSingleNode("processflow/steps/step[@name='Approve']/targets/target/members/member/@status").Value)
            Assert.Equal("DEMO\Ben", flow.SelectSingleNode("processflow/steps/step[@name='Approve']/targets/target/members/member/@name").Value)
        Next

        ' A top-level block; without a destination and the flags, the destination and view flow are cleared.
        Dim top As XmlNode = Load(Utilities.UpdateDocumentWithView("<_K2><SN>1_1</SN><ViewFlowData>old</ViewFlowData><CreateViewFlowLink/>" & _
            "<DestinationUser>DEMO\Ben</DestinationUser><DisableSubmitButtonDestination/></_K2>", "Review", "7_13", 7)).DocumentElement
        ' The shorter overload always replaces SN. It writes the two flags as the text "False"
        ' rather than leaving them empty.
        Assert.Equal("7_13||False||False", String.Join("|", Text(top, "SN"), Text(top, "ViewFlowData"), Text(top, "CreateViewFlowLink"), Text(top, "DestinationUser"), Text(top, "DisableSubmitButtonDestination")))

        ' A block two levels down is not looked for.
        Dim deep As String = "<order>" & vbCrLf & "  <data><_K2><SN>1_1</SN></_K2></data>" & vbCrLf & "</order>"
        ' The result equals the input character for character, including its CRLFs and
        ' indentation, so the text comes back unchanged when no block is found at the root or one
        ' level below it.
        Assert.Equal(deep, Utilities.UpdateDocumentWithView(deep, "Review", "7_13", 7))

        ' A connection string that names a host other than the one in the data file fails, and the
        ' message includes that host name.
        Assert.Contains("elsewhere", Assert.ThrowsAny(Of Exception)(Sub() Utilities.UpdateDocumentWithView(form.Replace("localhost", "elsewhere"), "A", "7_1", 7, "", "", True, True)).Message)
        ' An instance number that is not in the data file fails, and the message includes the
        ' number.
        Assert.Contains("99", Assert.ThrowsAny(Of Exception)(Sub() Utilities.UpdateDocumentWithView(form, "A", "99_1", 99, "", "", True, True)).Message)
        ' Every connection opened for the view flow is closed, when the view call fails too.
        Assert.Equal(0, WorkflowServer.ServerHost.Load().OpenConnections)
    End Sub

    <Fact()> Public Sub AttachmentFieldAddsAndUpdatesDocuments()
        ' The empty field is a fixed skeleton with an empty documents list and empty procinstid
        ' and documentid elements.
        Assert.Equal("<spsdocuments><documents></documents><procinstid></procinstid><documentid></documentid></spsdocuments>", Utilities.AttachementFieldXml())
        ' A blank field starts from the skeleton, and each of the four parts is stripped of its
        ' leading and trailing slashes before it is stored.
        Dim field As String = Utilities.AddAttachmentField(" ", "http://sps/", "/sites/team/", "/Shared Documents/", "/Order 1.xml")
        field = Utilities.AddAttachmentField(field, "http://sps", "sites/team", "Shared Documents", "Order 2.xml")
        ' Adding a document that differs only in letter case returns the field unchanged, so the
        ' duplicate check ignores case across server, site, folder and name.
        Assert.Equal(field, Utilities.AddAttachmentField(field, "HTTP://SPS", "Sites/Team", "shared documents", "ORDER 2.XML"))
        Dim accented As String = Utilities.AddAttachmentField(field, "http://sps", "sites/team", "Shared Documents", "Übersicht.xml")
        Assert.Equal(accented, Utilities.AddAttachmentField(accented, "http://sps", "sites/team", "Shared Documents", "Übersicht.xml"))
        Dim documents As XmlDocument = Load(field)
        ' Ids are numbered 1, 2 in the order the documents were added.
        Assert.Equal("1,2", String.Join(",", documents.SelectNodes("spsdocuments/documents/document/@id").Cast(Of XmlNode)().Select(Function(n) n.Value)))
        ' The stored parts are free of slashes. The full URL joins them with single slashes and
        ' encodes spaces as %20.
        Assert.Equal("http://sps|sites/team|Shared Documents|Order 1.xml|http://sps/sites/team/Shared%20Documents/Order%201.xml", _
            String.Join("|", New String() {"server", "site", "folder", "docname", "filefullurl"}.Select(Function(n) Text(documents, "spsdocuments/documents/document[@id='1']/" & n))))

        ' Even a server value that starts with a slash is trimmed, and a nested folder keeps its
        ' inner slash, giving "Archive/2024".
        Dim moved As XmlDocument = Load(Utilities.UpdateAttachmentField(field, 2, "/http://sps", "sites/team", "/Archive/2024/", "Order 2.xml"))
        Assert.Equal("Archive/2024", Text(moved, "spsdocuments/documents/document[@id='2']/folder"))
        Assert.Equal("http://sps/sites/team/Archive/2024/Order%202.xml", Text(moved, "spsdocuments/documents/document[@id='2']/filefullurl"))

        ' With no document of that id, the id is a position and is stamped on the document there.
        Dim byPosition As XmlDocument = Load(Utilities.UpdateAttachmentField(field.Replace("id=""1""", "id=""9"""), 1, "http://sps", "sites/team", "", "Order 9.xml"))
        Assert.Equal("Order 9.xml", Text(byPosition, "spsdocuments/documents/document[1]/docname"))
        Assert.Equal("1", byPosition.SelectSingleNode("spsdocuments/documents/document[1]/@id").Value)
        ' An empty folder stays empty in the element but leaves a double slash in the full URL.
        Assert.Equal("http://sps/sites/team//Order%209.xml", Text(byPosition, "spsdocuments/documents/document[1]/filefullurl"))
        ' Id 3 matches neither a document id nor a position, because the field holds only two
        ' documents, so the call throws.
        Assert.ThrowsAny(Of Exception)(Sub() Utilities.UpdateAttachmentField(field, 3, "http://sps", "sites/team", "", "x.xml"))
    End Sub

    <Fact()> Public Sub TempInfoPathFilesAreWrittenAndDeleted()
        ' The folder does not exist yet, so CreateTempInfoPathFile must create it before it writes
        ' the file.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "infopath-" & Guid.NewGuid().ToString("N"))
        Dim iePath As String = "unchanged"
        Dim given As String = Utilities.CreateTempInfoPathFile(folder, "<form/>", iePath, "form.xml")
        ' The returned path joins folder and name with a backslash on every platform.
        Assert.Equal(folder & "\form.xml", given)
        Assert.Equal("<form/>", File.ReadAllText(Path.Combine(folder, "form.xml")))
        Assert.Equal("unchanged", iePath)
        ' An empty folder falls back to a Temp folder beside the assembly, with the path joined as
        ' "/Temp" and then "\". The number 42 is written as its text form.
        Dim beside As String = Utilities.CreateTempInfoPathFile("", 42, iePath, "form.xml")
        Assert.Equal(Path.GetDirectoryName(GetType(SPSUtilities).Assembly.Location) & "/Temp\form.xml", beside)
        Assert.Equal("42", File.ReadAllText(beside))

        ' The first delete returns True, and the second returns False because the file is already
        ' gone.
        Assert.True(Utilities.DeleteTempInfoPathFile(given))
        Assert.False(Utilities.DeleteTempInfoPathFile(given))
        ' Only the file is removed, so the test deletes the folder itself.
        Directory.Delete(folder)
        Utilities.DeleteTempIPFileSystemFile(beside)
        Assert.False(File.Exists(beside))
        ' A second delete of a file that no longer exists must not throw.
        Utilities.DeleteTempIPFileSystemFile(beside)
    End Sub

    <Fact()> Public Sub ListWebServiceDeletesItemsAndDocuments()
        Using site As New StandInSite
            Dim url As String = site.Url
            ' The site keeps each list item as Lists/<list>/<id>.xml, so deleting the item through
            ' the web service removes this file.
            Dim item As String = Path.Combine(site.Folder, "Lists", "Tasks", "4.xml")
            Directory.CreateDirectory(Path.GetDirectoryName(item))
            File.WriteAllText(item, "<item/>")
            Assert.True(Utilities.DeleteSPSListItem(url, url, 4, "Tasks"))
            Assert.False(File.Exists(item))
            ' A trailing slash on the site URL still reaches the same list. Because item 4 is
            ' already gone, the service's error text comes back as the exception message.
            Assert.Equal("The list 'Tasks' has no item 4.", Assert.ThrowsAny(Of Exception)(Sub() Utilities.DeleteSPSListItem(url & "/", url, 4, "Tasks")).Message)
            ' The fifth argument, True, suppresses that error and the call reports True.
            Assert.True(Utilities.DeleteSPSListItem(url, url, 4, "Tasks", True))

            Dim document As String = Path.Combine(site.Folder, "Demo", "Documents", "Report.txt")
            ' The document path is resolved relative to the second URL, the /Demo subsite.
            Assert.True(Utilities.DeleteTempIPSPFile(url, url & "/Demo", "Documents/Report.txt", 1, 0))
            Assert.False(File.Exists(document))
            ' K2Server.Config gives 3 attempts 250 ms apart.
            Dim watch As Stopwatch = Stopwatch.StartNew()
            ' Here the path is an absolute URL and the retry settings come from the configuration
            ' file. The error quotes the server-relative path.
            Assert.Equal("There is no document at '/Demo/Documents/Report.txt'.", Assert.ThrowsAny(Of Exception)(Sub() Utilities.DeleteTempIPSPFile(url, url, url & "/Demo/Documents/Report.txt")).Message)
            ' Three attempts with two 250 ms gaps take at least 500 ms, and the upper bound leaves
            ' room for slow request handling.
            Assert.InRange(watch.ElapsedMilliseconds, 500, 3500)
            Assert.True(Utilities.DeleteTempIPSPFile(url, url, "Demo/Documents/Report.txt", 1, 0, IgnoreError:=True))

            ' Credentials are cached per URL. The key is trimmed and compared without regard to
            ' case, so the padded upper-case form returns the same instance, while a different URL
            ' gets a separate cache.
            Dim credentials As CredentialCache = Utilities.Credentials(url)
            Assert.NotNull(credentials.GetCredential(New Uri(url & "/Demo"), "NTLM"))
            Assert.Same(credentials, Utilities.Credentials(" " & url.ToUpperInvariant() & " "))
            Assert.NotSame(credentials, Utilities.Credentials(url & "/Demo"))
        End Using
    End Sub

    ''' <summary>
    ''' Passing True reads the design configuration instead of the default one. A missing key yields
    ''' an empty string rather than an exception, and the InfoPath lookups take slash-separated
    ''' paths.
    ''' </summary>
    <Fact()> Public Sub PropertiesComeFromTheConfigFilesBesideTheAssembly()
        Assert.Equal("http://localhost/", Utilities.GetProperties("SiteURL"))
        Assert.Equal("http://localhost/sites/design/", Utilities.GetProperties("SiteURL", True))
        Assert.Equal("", Utilities.GetProperties("Missing"))
        Assert.Equal("3", Utilities.GetInfoPathProperty("TempFile/NumberOfRetries"))
        Assert.Equal("", Utilities.GetInfoPathProperty("TempFile/Missing"))
    End Sub

    ' A copy of the stand-in SharePoint site (stubs/SharePoint/site) served by serve.sh on a free
    ' loopback port; disposing stops the server and removes the copy.
    Private Class StandInSite
        Implements IDisposable
        ''' <summary>
        ''' Each instance copies the site into its own unique temp folder, so the tests cannot
        ''' change the checked-in files.
        ''' </summary>
        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "site-" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Url As String
        Private ReadOnly Server As Process

        ''' <summary>
        ''' CallerFilePath supplies this source file's path at compile time, and two levels above
        ''' its directory is the root that holds stubs and serve.sh.
        ''' </summary>
        Public Sub New(<CallerFilePath()> Optional ByVal Here As String = "")
            Dim root As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Here), "..", ".."))
            Dim source As String = Path.Combine(root, "stubs", "SharePoint", "site")
            For Each file As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                ' The substring keeps its leading separator, so plain concatenation reproduces the
                ' relative layout under Folder.
                Dim target As String = Folder & file.Substring(source.Length)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                IO.File.Copy(file, target)
            Next
            ' Port 0 lets the operating system choose a free loopback port. The listener is
            ' stopped so that the server can bind that port.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            Url = "http://127.0.0.1:" & port
            ' The folder and port go to serve.sh as arguments, and the paths are quoted so that
            ' spaces survive.
            Server = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(root, "serve.sh") & """ """ & Folder & """ " & port) With {.UseShellExecute = False})
            Dim started As Stopwatch = Stopwatch.StartNew()
            ' The loop polls every 100 ms until a connection is accepted. After 30 seconds the
            ' exception filter stops catching, and the SocketException escapes the constructor.
            Do
                Try
                    Using client As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit Do
                Catch ex As SocketException When started.Elapsed.TotalSeconds < 30
                    Threading.Thread.Sleep(100)
                End Try
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' TERM is sent through kill, and the method waits for both kill and the server to exit
            ' so that no process is still using the folder when it is deleted.
            Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
            Server.WaitForExit()
            Directory.Delete(Folder, True)
        End Sub
    End Class
End Class

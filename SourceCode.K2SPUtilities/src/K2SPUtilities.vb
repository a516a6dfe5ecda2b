' Helpers for a workflow integration with a document-list server. Templates and Template hold
' title and web-template pairs. SPSUtilities reads settings from config files beside the executing
' assembly, builds task-list XML, and writes values into the _K2 block of form XML. It also writes
' and deletes temporary files and calls the K2SPSList web service to delete list items and
' documents, retrying where needed. Its only shared state is a credential cache kept for one
' server URL at a time; the attachment helpers share the XML layout produced by
' AttachementFieldXml.
Imports System.Xml
Imports System.Text
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Net
Imports System.IO

Imports System.Collections.Generic

Imports System.Runtime.InteropServices

Imports Microsoft.Win32

Imports System.Data.SqlClient

Imports SourceCode.K2Utilities
Imports SourceCode.K2SPUtilities.K2SpsList
Imports System.Threading

''' <summary>
''' Ordered, index-based collection of Template objects stored in an ArrayList. The Friend
''' constructor means only code in this assembly creates one, and fills it through Add.
''' </summary>
Public Class Templates
    Implements System.Collections.IEnumerable
    Friend m_Items As New ArrayList

    Friend Sub New()
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    ''' <summary>
    ''' The index is zero-based and must be below Count, or the ArrayList throws
    ''' ArgumentOutOfRangeException; the stored Object is cast back to Template.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Template
        Get
            Return CType(m_Items.Item(index), Template)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    ''' <summary>
    ''' Appends in call order with no duplicate check, so adding the same template twice makes it
    ''' appear twice in Count, Item and enumeration.
    ''' </summary>
    Function Add(ByVal oTemplate As Template)
        m_Items.Add(oTemplate)
    End Function

End Class
''' <summary>
''' Plain pair of a display title and a web template value; both stay Nothing until set.
''' </summary>
Public Class Template
    Private m_Title As String
    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(ByVal Value As String)
            m_Title = Value
        End Set
    End Property
    Private m_WebTemplate As String
    Public Property WebTemplate() As String
        Get
            Return m_WebTemplate
        End Get
        Set(ByVal Value As String)
            m_WebTemplate = Value
        End Set
    End Property
End Class

''' <summary>
''' Apart from the credential cache behind the Credentials property, each method works only from its
''' arguments and the config files, so the methods can be called in any order.
''' </summary>
Public Class SPSUtilities
    ''' <summary>
    ''' Offsets the tab count so iTab is one-based in CodeLineItem.
    ''' </summary>
    Private Const TABCONST As Integer = -1
    ''' <summary>
    ''' Relative path of the list web service, appended to the server URL by the delete methods.
    ''' </summary>
    Private Const WEBSERVICEPART As String = "_vti_bin/K2SPSList.asmx"
    ''' <summary>
    ''' Fallbacks used by DeleteTempIPSPFile when the InfoPath TempFile settings are absent: five
    ''' attempts, 1000 ms apart.
    ''' </summary>
    Private Const INFOPATH_DEFAULT_RETRIES As Integer = 5
    Private Const INFOPATH_DEFAULT_TIME_BETWEEN_RETRIES As Integer = 1000
    Private mCredentials As CredentialCache
    Private CurrentServerURL As String = ""

    ''' <summary>
    ''' The cache holds credentials for one server URL at a time, compared trimmed and
    ''' case-insensitively. Asking for a different URL rebuilds it. A value set through the
    ''' setter is cached for the setter's URL.
    ''' </summary>
    Public Property [Credentials](ByVal ServerURL As String) As CredentialCache
        Get
            ' Trim and ToLower make the comparison ignore case and surrounding spaces, so a URL
            ' that differs only in case reuses the cached credentials instead of rebuilding them.
            If IsNothing(mCredentials) OrElse _
              CurrentServerURL.Trim.ToLower <> ServerURL.Trim.ToLower Then
                CurrentServerURL = ServerURL
                mCredentials = GetWebServiceCredentials(ServerURL)
            End If
            Return mCredentials
        End Get
        Set(ByVal Value As CredentialCache)
            CurrentServerURL = ServerURL
            mCredentials = Value
        End Set
    End Property

    '######TEMPLATES OUTPUT#######

    Public Function CodeLineItem(ByVal strCode As String, ByVal iTab As Integer) As String
        ' Builds one indented line ending in CRLF, so results of successive calls can be
        ' concatenated. iTab 1 gives no tabs and iTab 3 gives two; iTab must be at least 1,
        ' because Append with a negative repeat count throws ArgumentOutOfRangeException.
        Dim StringBuilder As New System.Text.StringBuilder
        StringBuilder.Append(vbTab, TABCONST + iTab)
        StringBuilder.Append(strCode + vbCrLf)
        Return StringBuilder.ToString
    End Function

    Public Function GetProperties(ByVal PropertyName As String, Optional ByVal bUseStudioConfig As Boolean = False) As String
        Dim intLengthName As Integer
        Dim strLocalPath As String
        Dim xmlDoc As XmlDocument
        Dim xmlItem As XmlNode

        ' Derives the assembly's folder by cutting "<assembly name>.dll" off its full path. For
        ' example, a location ending in "\Bin\Util.dll" with name "Util" has 8 characters removed,
        ' leaving the path up to "\Bin\". This only works when the file name equals the assembly
        ' name plus ".dll".
        intLengthName = Len(Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".dll")
        strLocalPath = Reflection.Assembly.GetExecutingAssembly().Location.Substring(0, Reflection.Assembly.GetExecutingAssembly().Location.Length() - intLengthName)

        xmlDoc = New XmlDocument
        ' The optional flag picks K2Studio.Config instead of K2Server.Config; a missing file makes
        ' XmlDocument.Load throw, and the exception is not caught here.
        If bUseStudioConfig Then
            xmlDoc.Load(strLocalPath & "K2Studio.Config")
        Else
            xmlDoc.Load(strLocalPath & "K2Server.Config")
        End If

        ' PropertyName is joined into the XPath, so it may be a nested path such as
        ' "TempFile/NumberOfRetries". When no node matches, an empty string is returned, and
        ' callers treat that as "not set".
        xmlItem = xmlDoc.SelectSingleNode("//SPSProperties/" & PropertyName)
        If Not IsNothing(xmlItem) Then Return xmlItem.InnerText
        Return ""
    End Function

    Public Function GetInfoPathProperty(ByVal PropertyName As String) As String
        Dim intLengthName As Integer
        Dim strLocalPath As String
        Dim xmlDoc As XmlDocument
        Dim xmlItem As XmlNode

        intLengthName = Len(Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".dll")
        strLocalPath = Reflection.Assembly.GetExecutingAssembly().Location.Substring(0, Reflection.Assembly.GetExecutingAssembly().Location.Length() - intLengthName)

        xmlDoc = New XmlDocument

        xmlDoc.Load(strLocalPath & "K2Server.Config")


        ' Same lookup as GetProperties, but always in K2Server.Config and under the InfoPath
        ' section.
        xmlItem = xmlDoc.SelectSingleNode("//InfoPath/" & PropertyName)
        If Not IsNothing(xmlItem) Then Return xmlItem.InnerText
        Return ""
    End Function
    ''' <summary>
    ''' Builds the ListItems XML for one task entry. Each field is an Item element keyed by its Name
    ''' attribute, and the element order is fixed.
    ''' </summary>
    Public Function CreateTaskXML(ByVal strTitle As String, ByVal strWorkSpaceURL As String, ByVal strTaskItemURL As String, _
      ByVal strPriority As String, ByVal IntUserID As Integer, ByVal strStatus As String, ByVal strProcessName As String, _
      ByVal strActivityName As String) As String
        Dim strXML As String
        Dim StringBuilder As New System.Text.StringBuilder

        ' The workspace link always points at the default page, so "sites/ws" becomes
        ' "sites/ws/Default.aspx".
        strWorkSpaceURL &= "/Default.aspx"

        StringBuilder.Append("<ListItems>")
        ' SecurityElement.Escape turns &, <, >, quotes and apostrophes into entities, so free text
        ' cannot break the element structure.
        StringBuilder.Append("<Item Name=""Title"" Description="""">" & SecurityElement.Escape(strTitle) & "</Item>")
        StringBuilder.Append("<Item Name=""Task Link"" Description=""Task Item"">" & SecurityElement.Escape(strTaskItemURL) & "</Item>")
        StringBuilder.Append("<Item Name=""Workspace"" Description=""Document Workspace"">" & SecurityElement.Escape(strWorkSpaceURL) & "</Item>")
        StringBuilder.Append("<Item Name=""K2.net Process"" Description="""">" & SecurityElement.Escape(strProcessName.Trim) & "</Item>")
        StringBuilder.Append("<Item Name=""K2.net Activity"" Description="""">" & SecurityElement.Escape(strActivityName.Trim) & "</Item>")
        StringBuilder.Append("<Item Name=""Priority"" Description="""">" & SecurityElement.Escape(strPriority) & "</Item>")
        ' The user ID is an Integer, so its text is digits and an optional minus sign and needs no
        ' escaping.
        StringBuilder.Append("<Item Name=""Assigned To"" Description="""">" & IntUserID & "</Item>")
        StringBuilder.Append("</ListItems>")
        strXML = StringBuilder.ToString
        StringBuilder = Nothing
        Return strXML
    End Function

    Public Function UpdateDocumentWithView(ByVal strXMLString As String, ByVal strView As String, ByVal strSerialNo As String, _
      ByVal ProcInstID As Long, ByVal ConnectionString As String, ByVal DestUserName As String, ByVal ShowViewFlowLink As Boolean, ByVal UseCachedViewFlowData As Boolean) As String
        Return UpdateDocumentWithViewInternal(strXMLString, strView, strSerialNo, ProcInstID, ConnectionString, DestUserName, ShowViewFlowLink, UseCachedViewFlowData)
    End Function

    ''' <summary>
    ''' Short form: both view-flow flags are False and there is no destination user. As a result
    ''' ViewFlowData and DestinationUser are cleared, CreateViewFlowLink becomes "False" and
    ''' DisableSubmitButtonDestination becomes "False".
    ''' </summary>
    Public Function UpdateDocumentWithView(ByVal strXMLString As String, ByVal strView As String, ByVal strSerialNo As String, _
     ByVal ProcInstID As Long, Optional ByVal ConnectionString As String = "") As String
        Return UpdateDocumentWithViewInternal(strXMLString, strView, strSerialNo, ProcInstID, ConnectionString, "", False, False)
    End Function

    ''' <summary>
    ''' Loads the form XML, finds its _K2 element, overwrites the known child elements from the
    ''' arguments, and returns the whole document as a string. If no _K2 element is found, the XML
    ''' is returned re-serialised but otherwise unchanged.
    ''' </summary>
    Private Function UpdateDocumentWithViewInternal(ByVal strXMLString As String, ByVal strView As String, ByVal strSerialNo As String, _
        ByVal ProcInstID As Long, ByVal ConnectionString As String, ByVal DestUserName As String, ByVal ShowViewFlowLink As Boolean, ByVal UseCachedViewFlowData As Boolean) As String
        Dim xmlDoc As XmlDocument
        Dim xmlItem As XmlNode
        Dim xmlk2Element As XmlNode
        Dim xmlRootElement As XmlNode
        Dim strServer As String = ""
        Dim strResults As String
        Dim strConnection() As String
        Dim strViewFlowData As String
        Dim ex As Exception
        Dim k2Con As K2ROM.Connection
        Dim k2Server As K2ROM.ServerItem

        Try
            xmlDoc = New XmlDocument
            ' Keeps the form's original whitespace in the returned OuterXml.
            xmlDoc.PreserveWhitespace = True
            xmlDoc.LoadXml(strXMLString)

            xmlk2Element = Nothing
            xmlRootElement = Nothing

            ' First looks among the document's own children, which matches only when the root
            ' element itself is named _K2, and records the first element as the root.
            For Each xmlItem In xmlDoc.ChildNodes
                If xmlItem.LocalName = "_K2" Then
                    xmlk2Element = xmlItem
                    Exit For
                Else
                    If xmlItem.NodeType = XmlNodeType.Element And IsNothing(xmlRootElement) Then xmlRootElement = xmlItem
                End If
            Next

            ' Otherwise searches one level down, among the root's direct children; deeper _K2
            ' elements are not found.
            If IsNothing(xmlk2Element) And Not IsNothing(xmlRootElement) Then
                For Each xmlItem In xmlRootElement.ChildNodes
                    If xmlItem.LocalName = "_K2" Then
                        xmlk2Element = xmlItem
                        Exit For
                    End If
                Next
            End If

            If Not IsNothing(xmlk2Element) Then
                For Each xmlItem In xmlk2Element.ChildNodes
                    ' Names are matched after trimming and are case-sensitive; child elements with
                    ' other names are left as they are.
                    Select Case xmlItem.LocalName.Trim
                        Case "DocumentView"
                            xmlItem.InnerText = strView
                        Case "SN"
                            xmlItem.InnerText = strSerialNo
                        Case "ConnectionString"
                            ' Takes the server from the first ";"-separated segment when it
                            ' contains "k2server=". For "k2server=srv1;port=5252", the segment
                            ' "k2server=srv1" has 13 characters, and Right keeps the last 4,
                            ' giving "srv1". Text without a ";" leaves strServer empty.
                            If InStr(xmlItem.InnerText, ";") > 0 Then
                                strConnection = xmlItem.InnerText.Split(";")
                                If Not IsNothing(strConnection) Then
                                    Try
                                        If InStr(CStr(strConnection.GetValue(0)), "k2server=") Then
                                            strServer = Right(CStr(strConnection.GetValue(0)).Trim, CStr(strConnection.GetValue(0)).Length - 9)
                                        End If
                                    Catch ex
                                        strServer = ""
                                    End Try
                                End If
                            End If
                        ' strServer is set only by the ConnectionString case, so ConnectionString
                        ' must come before ViewFlowData among the children, or the connection
                        ' opens with an empty server name.
                        Case "ViewFlowData"
                            If ShowViewFlowLink And UseCachedViewFlowData Then
                                k2Con = New SourceCode.K2ROM.Connection
                                ' A non-blank ConnectionString argument is passed to Open along
                                ' with the server; otherwise only the server is used.
                                If ConnectionString.Trim.Length > 0 Then
                                    k2Con.Open(strServer, ConnectionString)
                                Else
                                    k2Con.Open(strServer)
                                End If
                                Try
                                    strViewFlowData = k2Con.ViewProcessInstance(ProcInstID)
                                    If strViewFlowData.Trim.Length > 0 Then
                                        ' XmlConvert.EncodeName escapes characters that are not
                                        ' valid in an XML name as _xHHHH_ sequences before the
                                        ' data is stored as text. The Finally block closes the
                                        ' connection even when ViewProcessInstance throws.
                                        xmlItem.InnerText = Xml.XmlConvert.EncodeName(strViewFlowData)
                                    Else
                                        xmlItem.InnerText = ""
                                    End If
                                Finally
                                    k2Con.Close()
                                End Try
                                k2Con = Nothing
                                k2Server = Nothing
                            Else
                                xmlItem.InnerText = ""
                            End If
                        Case "CreateViewFlowLink"
                            xmlItem.InnerText = ShowViewFlowLink.ToString
                        ' The element name is matched exactly as spelled here, so the form must
                        ' use the same spelling.
                        Case "UseChachedViewFlowData"
                            xmlItem.InnerText = UseCachedViewFlowData.ToString
                        Case "DestinationUser"
                            If DestUserName.Trim.Length > 0 Then
                                xmlItem.InnerText = DestUserName
                            Else
                                xmlItem.InnerText = ""
                            End If
                        Case "DisableSubmitButtonDestination"
                            If DestUserName.Trim.Length > 0 Then
                                ' The Boolean is converted implicitly, so the element text becomes
                                ' "True" or "False".
                                xmlItem.InnerText = True
                            Else
                                xmlItem.InnerText = False
                            End If
                    End Select
                Next
            End If

            strResults = xmlDoc.OuterXml
        Catch ex
            ' Callers receive a new Exception carrying only the original message; the original
            ' exception type is not kept.
            Throw New Exception(ex.Message)
        End Try

        Return strResults
    End Function

    ''' <summary>
    ''' Writes objContent to strFileName in a temp folder and returns the full path, or "" if the
    ''' file is not there afterwards. As a side effect it sets strIEPath from the registry;
    ''' strIEPath keeps its incoming value when the key is absent.
    ''' </summary>
    Public Function CreateTempInfoPathFile(ByVal strTempPath As String, ByVal objContent As Object, ByRef strIEPath As String, ByVal strFileName As String) As String
        Dim rKey As Microsoft.Win32.RegistryKey
        Dim oFS As FileStream
        Dim oSW As StreamWriter
        Dim oDir As DirectoryInfo

        Try
            ' Reads the Path value under HKLM and appends the executable name; a missing Path
            ' value yields just "\IEXPLORE.EXE".
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("software\microsoft\IE Setup\Setup")
            If Not rKey Is Nothing Then strIEPath = rKey.GetValue("Path", "") & "\IEXPLORE.EXE"
            If strTempPath.Trim.Length > 0 Then
                If Right(strTempPath, 1) <> "\" Then strTempPath &= "\"
            Else
                ' With a blank strTempPath, the folder is Temp\ under the path left after dropping
                ' the last 17 characters of the executing assembly's location.
                strTempPath = Left(Reflection.Assembly.GetExecutingAssembly().Location(), Reflection.Assembly.GetExecutingAssembly().Location.Length - 17) & "Temp\"
            End If
            oDir = New DirectoryInfo(strTempPath)
            If Not oDir.Exists Then oDir.Create()
            ' Deletes any existing file first, so the new content fully replaces the old one.
            If File.Exists(strTempPath & strFileName) Then File.Delete(strTempPath & strFileName)

            oFS = File.Create(strTempPath & strFileName)
            oSW = New StreamWriter(oFS)
            ' StreamWriter.Write(Object) writes the object's ToString text. Closing the writer
            ' flushes it before the existence check below.
            oSW.Write(objContent)
            oSW.Close()
            oFS.Close()

            If File.Exists(strTempPath & strFileName) Then Return strTempPath & strFileName

            Return ""
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True after deleting an existing file. When no file exists, execution reaches the end
    ''' of the function, which returns the Boolean default, False.
    ''' </summary>
    Public Function DeleteTempInfoPathFile(ByVal strFilePath As String) As Boolean
        Try
            If File.Exists(strFilePath) Then
                File.Delete(strFilePath)
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetWebServiceCredentials, this normalises the URL to end in "/" and adds "_vti_bin/"
    ''' before the lookup, so "srv" and "srv/" both resolve "srv/_vti_bin/".
    ''' </summary>
    Public Function GetCredentials(ByVal ServerURL As String) As CredentialCache
        Dim oCreds As New CredentialCache
        If Not ServerURL.EndsWith("/") Then ServerURL &= "/"

        Return SourceCode.K2Utilities.GeneralMod.GetCredentials(ServerURL & "_vti_bin/")
    End Function

    Public Function GetWebServiceCredentials(ByVal ServerURL As String) As CredentialCache
        Return SourceCode.K2Utilities.GeneralMod.GetCredentials(ServerURL)
    End Function

    ''' <summary>
    ''' Deletes one list item through the web service and returns True on every path that does not
    ''' throw. With IgnoreError set, both a False result from the service and an exception are also
    ''' reported as True.
    ''' </summary>
    Function DeleteSPSListItem(ByVal SharepointServerURL As String, ByVal SiteURL As String, ByVal ListID As Integer, _
      ByVal ListName As String, Optional ByVal IgnoreError As Boolean = False) As Boolean
        Dim strXML As String = ""
        Dim objK2SPSListItems As K2SPSList.K2SPSList
        Dim strURL As String = ""
        Dim arGUID As New ArrayList
        Dim sResults As String
        Try
            objK2SPSListItems = New K2SPSList.K2SPSList

            ' Joins the server URL and service path with exactly one slash, whether or not the
            ' trimmed server URL already ends in "/".
            If SharepointServerURL.Trim.EndsWith("/") Then
                strURL = SharepointServerURL.Trim & WEBSERVICEPART
            Else
                strURL = SharepointServerURL.Trim & "/" & WEBSERVICEPART
            End If

            objK2SPSListItems.Url = strURL
            objK2SPSListItems.Credentials = GetCredentials(SharepointServerURL)
            ' A False result carries its error text in sResults, which becomes the exception
            ' message.
            If Not objK2SPSListItems.DeleteListItem(SiteURL, ListName, ListID, sResults) Then
                If Not IgnoreError Then Throw New Exception(sResults)
                Return True
            Else

                Return True
            End If
        Catch ex As Exception
            If Not IgnoreError Then Throw New Exception(ex.Message)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Reads the retry count and delay from the InfoPath TempFile settings and falls back to the
    ''' constants when they are empty. A value that is not numeric makes CInt throw here, before any
    ''' delete is attempted.
    ''' </summary>
    Function DeleteTempIPSPFile(ByVal SharepointServerURL As String, ByVal SiteURL As String, ByVal FileURL As String, Optional ByVal IgnoreError As Boolean = False) As Boolean
        Dim strNumberOfRetries As String = GetInfoPathProperty("TempFile/NumberOfRetries")
        Dim strMillisecondsBetweenRetries As String = GetInfoPathProperty("TempFile/MillisecondsBetweenRetries")

        Dim iNumberOfRetries As Integer = INFOPATH_DEFAULT_RETRIES
        If strNumberOfRetries <> "" Then
            iNumberOfRetries = CInt(strNumberOfRetries.Trim)
        End If

        Dim iMillisecondsBetweenRetries As Integer = INFOPATH_DEFAULT_TIME_BETWEEN_RETRIES
        If strMillisecondsBetweenRetries <> "" Then
            iMillisecondsBetweenRetries = CInt(strMillisecondsBetweenRetries.Trim)
        End If

        Return DeleteTempIPSPFile(SharepointServerURL, SiteURL, FileURL, iNumberOfRetries, iMillisecondsBetweenRetries, IgnoreError:=IgnoreError)
    End Function

    ''' <summary>
    ''' Deletes a document by URL, making at most NumberOfRetries attempts in total and pausing
    ''' TimeBetweenRetries ms after each failure but the last. With 5 and 1000, up to four pauses
    ''' add about four seconds. A count of 1 or less means a single attempt.
    ''' </summary>
    Function DeleteTempIPSPFile(ByVal SharepointServerURL As String, ByVal SiteURL As String, ByVal FileURL As String, ByVal NumberOfRetries As Integer, ByVal TimeBetweenRetries As Integer, Optional ByVal IgnoreError As Boolean = False) As Boolean
        Dim strXML As String = ""
        Dim objK2SPSListItems As K2SPSList.K2SPSList
        Dim strURL As String = ""
        Dim arGUID As New ArrayList
        Dim sResults As String
        Dim i As Integer = 0
        Dim ex As Exception
        Try
            objK2SPSListItems = New K2SPSList.K2SPSList

            If SharepointServerURL.Trim.EndsWith("/") Then
                strURL = SharepointServerURL.Trim & WEBSERVICEPART
            Else
                strURL = SharepointServerURL.Trim & "/" & WEBSERVICEPART
            End If

            objK2SPSListItems.Url = strURL
            objK2SPSListItems.Credentials = GetCredentials(SharepointServerURL)

            While True
                Try
                    ' i counts attempts, not retries: with NumberOfRetries 5, the fifth failure
                    ' fails the i < 5 test and rethrows.
                    i += 1
                    If Not objK2SPSListItems.DeleteDocumentFromUrl(SiteURL, FileURL, sResults) Then Throw New Exception(sResults)
                    Return True
                Catch ex
                    If i < NumberOfRetries Then
                        Thread.Sleep(TimeBetweenRetries)
                    Else
                        Throw New Exception(ex.Message)
                    End If
                End Try
            End While

        Catch ex
            ' The final failure from the loop arrives here. IgnoreError decides whether it is
            ' thrown to the caller or reported as True.
            If Not IgnoreError Then
                Throw New Exception(ex.Message)
            Else
                Return True
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes a local file with up to 11 attempts, 500 ms apart, so about five seconds of waiting
    ''' at most. After the last failure it stops without raising anything. FileInfo.Delete does not
    ''' throw when the file does not exist, so a missing file ends the loop on the first pass.
    ''' </summary>
    Function DeleteTempIPFileSystemFile(ByVal FilePath As String)
        Dim intTotalAttempts As Integer = 0
        While True
            Try
                intTotalAttempts += 1
                Dim oFile As FileInfo = New FileInfo(FilePath)
                If Not IsNothing(oFile) Then oFile.Delete()
                Exit While
            Catch ex As Exception
                If intTotalAttempts < 11 Then
                    System.Threading.Thread.Sleep(500)
                Else
                    Exit While
                End If
            End Try
        End While
    End Function

    ''' <summary>
    ''' Updates a sinle attachment field
    ''' </summary>
    ''' <param name="sXml">The sXML of the attachment field data, in the structure of "spsdocuments/documents/document" </param>
    ''' <param name="DocumentID">DocumentID identifier</param>
    ''' <param name="Server">Server URL or '/myweb'</param>
    ''' <param name="Site">Site URL or '/myweb/mainsite.aspx'</param>
    ''' <param name="Folder">Folder new file URL or '/' or 'folder1/folder2'</param>
    ''' <param name="FileName">New file name</param>
    Public Function UpdateAttachmentField(ByVal sXml As String, ByVal DocumentID As Integer, ByVal Server As String, ByVal Site As String, ByVal Folder As String, ByVal FileName As String) As String
        ' Normalises the path parts, builds an encoded file URL, and overwrites the matching
        ' document element's children, then returns the whole XML.
        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(sXml)

        ' Server, Site and Folder each lose one leading and one trailing slash; FileName loses
        ' only a leading one. This way the parts can be joined with single slashes.
        If Server.StartsWith("/") Then
            Server = Server.Substring(1)
        End If
        If Server.EndsWith("/") Then
            Server = Server.Substring(0, Server.Length - 1)
        End If

        If Site.StartsWith("/") Then
            Site = Site.Substring(1)
        End If
        If Site.EndsWith("/") Then
            Site = Site.Substring(0, Site.Length - 1)
        End If

        If Folder.StartsWith("/") Then
            Folder = Folder.Substring(1)
        End If
        If Folder.EndsWith("/") Then
            Folder = Folder.Substring(0, Folder.Length - 1)
        End If

        If FileName.StartsWith("/") Then
            FileName = FileName.Substring(1)
        End If

        ' For Server "/myweb/", Site "sub", Folder "/Docs/" and FileName "a b.doc", the joined
        ' path is "myweb/sub/Docs/a b.doc". UrlPathEncode then turns the space into %20 and leaves
        ' the slashes alone.
        Dim fileurl As String = (Server & "/" & Site & "/" & Folder & "/" & FileName)
        fileurl = HttpUtility.UrlPathEncode(fileurl)

        ' Documents are matched first by their id attribute.
        Dim node As XmlNode = xmlDoc.SelectSingleNode("spsdocuments/documents/document[@id='" & DocumentID.ToString & "']")
        If (node Is Nothing) Then
            Dim documentsArray As XmlNodeList = xmlDoc.SelectNodes("spsdocuments/documents/document")
            ' If no element has that id, DocumentID is taken as a one-based position among the
            ' document elements, and the element found there is given that id. The position must
            ' exist, because the code below uses the node without a check.
            node = documentsArray(DocumentID - 1)

            Dim idAttribute As XmlAttribute = xmlDoc.CreateAttribute("id")
            idAttribute.Value = DocumentID.ToString
            node.Attributes.Append(idAttribute)
        End If

        ' Each of the five child elements must already exist, because SelectSingleNode returns
        ' Nothing for a missing one. The workspace element is not touched.
        node.SelectSingleNode("./server").InnerText = Server
        node.SelectSingleNode("./site").InnerText = Site
        node.SelectSingleNode("./folder").InnerText = Folder
        node.SelectSingleNode("./docname").InnerText = FileName
        node.SelectSingleNode("./filefullurl").InnerText = fileurl

        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Adds a document to the attachment field
    ''' </summary>
    ''' <param name="sXml">The sXML of the attachment field data, in the structure of "spsdocuments/documents/document", or a blank/empty string to create the field data</param>
    ''' <param name="Server">Server URL or '/myweb'</param>
    ''' <param name="Site">Site URL or '/myweb/mainsite.aspx'</param>
    ''' <param name="Folder">Folder new file URL or '/' or 'folder1/folder2'</param>
    ''' <param name="FileName">New file name</param>
    Public Function AddAttachmentField(ByVal sXml As String, ByVal Server As String, ByVal Site As String, ByVal Folder As String, ByVal FileName As String) As String
        ' A blank or whitespace-only sXml starts from the empty skeleton, so the first attachment
        ' creates the field data.
        If sXml.Trim = "" Then
            sXml = AttachementFieldXml()
        End If

        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(sXml)

        If Server.StartsWith("/") Then
            Server = Server.Substring(1)
        End If
        If Server.EndsWith("/") Then
            Server = Server.Substring(0, Server.Length - 1)
        End If

        If Site.StartsWith("/") Then
            Site = Site.Substring(1)
        End If
        If Site.EndsWith("/") Then
            Site = Site.Substring(0, Site.Length - 1)
        End If

        If Folder.StartsWith("/") Then
            Folder = Folder.Substring(1)
        End If
        If Folder.EndsWith("/") Then
            Folder = Folder.Substring(0, Folder.Length - 1)
        End If

        If FileName.StartsWith("/") Then
            FileName = FileName.Substring(1)
        End If

        Dim fileurl As String = (Server & "/" & Site & "/" & Folder & "/" & FileName)
        fileurl = HttpUtility.UrlPathEncode(fileurl)

        'check if exist, if so - return complete xml

        Try
            Dim loCase As String = "abcdefghijklmnopqrstuvwxyz"
            Dim upCase As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

            ' This is a case-insensitive duplicate check on server, site, folder and docname;
            ' translate folds only the ASCII letters A-Z, on both sides, so other letters must
            ' match exactly. filefullurl is not compared. Each value is quoted by XPathLiteral,
            ' so an apostrophe in a name does not break the query.
            Dim node As XmlNode = xmlDoc.SelectSingleNode("//document[translate(./server, '" & upCase & "' , '" & _
                    loCase & "' )=translate(" & XPathLiteral(Server) & ", '" & upCase & "' , '" & loCase & "' ) and " & _
                    "translate(./site, '" & upCase & "' , '" & _
                    loCase & "' )=translate(" & XPathLiteral(Site) & ", '" & upCase & "' , '" & loCase & "' ) and " & _
                    "translate(./folder, '" & upCase & "' , '" & _
                    loCase & "' )=translate(" & XPathLiteral(Folder) & ", '" & upCase & "' , '" & loCase & "' ) and " & _
                    "translate(./docname, '" & upCase & "' , '" & _
                    loCase & "' )=translate(" & XPathLiteral(FileName) & ", '" & upCase & "' , '" & loCase & "' )]")
            If node IsNot Nothing Then
                Return xmlDoc.OuterXml
            End If
        Catch
        End Try
        ' The new document is appended when the duplicate check finds nothing. It is also appended
        ' when the XPath query throws, because the empty Catch swallows the error.
        Dim doc As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "document", "")
        doc.Attributes.Append(xmlDoc.CreateNode(XmlNodeType.Attribute, "id", ""))
        ' The id is the current document count plus one: with two documents present, the new one
        ' gets "3". This keeps ids unique only while ids follow document positions.
        doc.Attributes.ItemOf("id").Value = (xmlDoc.SelectNodes("spsdocuments/documents/document").Count + 1)

        Dim serverElement As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "server", "")
        serverElement.InnerText = Server
        doc.AppendChild(serverElement)

        Dim siteElement As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "site", "")
        siteElement.InnerText = Site
        doc.AppendChild(siteElement)

        ' workspace is always written empty, keeping the same child layout as existing document
        ' elements.
        Dim workspaceElement As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "workspace", "")
        workspaceElement.InnerText = ""
        doc.AppendChild(workspaceElement)

        Dim folderElement As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "folder", "")
        folderElement.InnerText = Folder
        doc.AppendChild(folderElement)

        Dim docnameElement As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "docname", "")
        docnameElement.InnerText = FileName
        doc.AppendChild(docnameElement)

        Dim fileurlElement As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "filefullurl", "")
        fileurlElement.InnerText = fileurl
        doc.AppendChild(fileurlElement)

        ' The XML must contain spsdocuments/documents, which AttachementFieldXml guarantees for
        ' new data.
        Dim documentsNode As XmlNode = xmlDoc.SelectSingleNode("spsdocuments/documents")
        documentsNode.AppendChild(doc)

        Return xmlDoc.OuterXml
    End Function


    ''' <summary>
    ''' Returns base attachemnt field consturcture with required elements
    ''' </summary>
    Public Function AttachementFieldXml() As String
        ' Skeleton used by AddAttachmentField: an empty documents list followed by empty
        ' procinstid and documentid elements.
        Dim sb As New StringBuilder()
        sb.Append("<spsdocuments>")
        sb.Append("<documents>")
        sb.Append("</documents>")
        sb.Append("<procinstid></procinstid>")
        sb.Append("<documentid></documentid>")
        sb.Append("</spsdocuments>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Value as an XPath string literal: in apostrophes, in quotes when it holds an apostrophe,
    ''' or joined with concat when it holds both.
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal Value As String) As String
        ' XPath 1.0 literals cannot escape quotes, so the quoting changes with the content. For
        ' example, O'Neil becomes "O'Neil", and a'b"c becomes concat('a', "'", 'b"c').
        If Not Value.Contains("'") Then Return "'" & Value & "'"
        If Not Value.Contains("""") Then Return """" & Value & """"
        Return "concat('" & Value.Replace("'", "', ""'"", '") & "')"
    End Function
End Class

' Stand-in for the workflow server's directory and administration commands: the user manager, its
' domains, users and groups, their permissions, the worklist, the admin users and exports. Tables:
'   <Domains UserManager="ADS"><Domain Name= Path=/></Domains>
'   <Users><User Name= Description= Email= Path=/></Users>, <Groups><Group Name= Description= Path=/></Groups>
'   the permissions of users and groups are the process catalogue's ProcSetPermissions
'   <Worklist><Item ID= ProcName= ActivityName= EventName= Folio= StartDate= Destination= Status=/></Worklist>
'   <AdminUsers><AdminUser Name= Admin= Export=/></AdminUsers>
'   <Exports><Export Xml=><File Name= Date= Bytes=(base64)/></Export></Exports> (kept as they arrive)
Imports SourceCode.K2CSC

Namespace WorkflowServer

    Partial Public Class ServerHost

        Private Sub GetUserManagerType(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Reply.AddString(Section("Domains").GetAttribute("UserManager"))
        End Sub

        Private Sub GetDomains(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim domains As List(Of XmlElement) = Items("Domains/Domain")
            Reply.AddInt32(domains.Count)
            For Each domain As XmlElement In domains
                Reply.AddString(domain.GetAttribute("Name"))
                Reply.AddString(domain.GetAttribute("Path"))
            Next
        End Sub

        ' Name, description and e-mail filters, then (from version 2) the LDAP path.
        Private Sub GetUsers(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim users As List(Of XmlElement) = Matching(Items("Users/User"), Request, "Name", "Description", "Email")
            If Request.Version >= 2 Then users = Matching(users, Request, "Path")
            Reply.AddInt32(users.Count)
            For Each user As XmlElement In users
                Reply.AddString(user.GetAttribute("Name"))
                Reply.AddString(user.GetAttribute("Description"))
                Reply.AddString(user.GetAttribute("Email"))
            Next
        End Sub

        Private Sub GetGroups(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim groups As List(Of XmlElement) = Matching(Items("Groups/Group"), Request, "Name", "Description")
            If Request.Version >= 2 Then groups = Matching(groups, Request, "Path")
            Reply.AddInt32(groups.Count)
            For Each group As XmlElement In groups
                Reply.AddString(group.GetAttribute("Name"))
                Reply.AddString(group.GetAttribute("Description"))
            Next
        End Sub

        Private Sub GetUserPermissions(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            WritePermissions(Reply, Named(Items("ProcSetPermissions/Permission"), "UserName", Request.GetString()))
        End Sub

        Private Sub GetGroupPermissions(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            WritePermissions(Reply, Named(Items("ProcSetPermissions/Permission"), "GroupName", Request.GetString()))
        End Sub

        ' Destination, process, activity, event and folio filters, then the from and to dates (none when not set).
        Private Sub GetWorkListItems(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim list As List(Of XmlElement) = Matching(Items("Worklist/Item"), Request, "Destination", "ProcName", "ActivityName", "EventName", "Folio")
            Dim fromDate As DateTime = Request.GetDateTime()
            Dim toDate As DateTime = Request.GetDateTime()
            list.RemoveAll(Function(item) DateOf(item, "StartDate") < fromDate OrElse (toDate <> DateTime.MinValue AndAlso DateOf(item, "StartDate") > toDate))
            Reply.AddInt32(list.Count)
            For Each item As XmlElement In list
                Reply.AddInt32(CInt(Int(item, "ID")))
                Reply.AddString(item.GetAttribute("ProcName"))
                Reply.AddString(item.GetAttribute("ActivityName"))
                Reply.AddString(item.GetAttribute("EventName"))
                Reply.AddString(item.GetAttribute("Folio"))
                Reply.AddDateTime(DateOf(item, "StartDate"))
                Reply.AddString(item.GetAttribute("Destination"))
                If Reply.Version > 3 Then Reply.AddByte(CByte(Int(item, "Status")))
            Next
        End Sub

        Private Sub RedirectWorklistItem(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim item As XmlElement = ExistingItem("Worklist/Item", Request.GetInt32(), "worklist item")
            item.SetAttribute("Destination", Request.GetString())
        End Sub

        ' A released item is available again.
        Private Sub ReleaseWorklistItem(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            ExistingItem("Worklist/Item", Request.GetInt32(), "worklist item").SetAttribute("Status", "0")
        End Sub

        Private Sub GetAdminExportUsers(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim users As List(Of XmlElement) = Items("AdminUsers/AdminUser")
            Reply.AddInt32(users.Count)
            For Each user As XmlElement In users
                Reply.AddString(user.GetAttribute("Name"))
                Reply.AddBool(Bool(user, "Admin"))
                Reply.AddBool(Bool(user, "Export"))
            Next
        End Sub

        ' Name, admin and export flags for each user sent, up to the end of the request: a known user is changed, a new one added.
        Private Sub SaveServerUsers(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            While Request.Position < Request.Size
                Dim name As String = Request.GetString()
                Dim user As XmlElement = AdminUser(name)
                If user Is Nothing Then user = AddItem(Section("AdminUsers"), "AdminUser", "Name", name)
                user.SetAttribute("Admin", Request.GetBool().ToString().ToLower())
                user.SetAttribute("Export", Request.GetBool().ToString().ToLower())
            End While
        End Sub

        ' True when the user was removed; the logged-on user is never removed.
        Private Sub RemoveAdminUsers(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim name As String = Request.GetString()
            Dim user As XmlElement = AdminUser(name)
            Dim remove As Boolean = user IsNot Nothing AndAlso Not String.Equals(name.Trim(), Data.GetAttribute("User"), StringComparison.OrdinalIgnoreCase)
            If remove Then user.ParentNode.RemoveChild(user)
            Reply.AddBool(remove)
        End Sub

        ' The XML, then each file's name, date and bytes up to the end of the request.
        Private Sub Export(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim export As XmlElement = AddItem(Section("Exports"), "Export", "Xml", Request.GetString())
            While Request.Position < Request.Size
                AddItem(export, "File", "Name", Request.GetString(), "Date", Request.GetDateTime(), "Bytes", Convert.ToBase64String(Request.GetByteArray()))
            End While
        End Sub

        ' Reads one filter a named attribute from the request and keeps the elements whose attribute
        ' holds it (any case); an empty filter keeps all.
        Private Shared Function Matching(ByVal Elements As List(Of XmlElement), ByVal Request As ArchiveX, ByVal ParamArray Names() As String) As List(Of XmlElement)
            Dim list As New List(Of XmlElement)(Elements)
            For Each name As String In Names
                Dim filter As String = Request.GetString()
                list.RemoveAll(Function(element) element.GetAttribute(name).IndexOf(filter, StringComparison.OrdinalIgnoreCase) < 0)
            Next
            Return list
        End Function

        ' The permission records of one user or group (ProcSetPermissions, kept with the process catalogue).
        Private Shared Function Named(ByVal Permissions As List(Of XmlElement), ByVal Attribute As String, ByVal Name As String) As List(Of XmlElement)
            Return Permissions.FindAll(Function(p) String.Equals(p.GetAttribute(Attribute), Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function AdminUser(ByVal Name As String) As XmlElement
            Return Items("AdminUsers/AdminUser").Find(Function(u) String.Equals(u.GetAttribute("Name"), Name.Trim(), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace

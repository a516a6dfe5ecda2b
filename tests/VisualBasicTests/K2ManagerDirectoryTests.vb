Imports System.IO
Imports SourceCode.K2Mng
Imports Xunit

' Domains, users, groups, permissions, worklist, admin users and export through K2Manager.
Public Class K2ManagerDirectoryTests
    ''' <summary>
    ''' The tests count against these rows: three users for any filter, two groups, one permission
    ''' row naming the first user, and two worklist items in state order, so adding or removing a
    ''' row changes the expected numbers below.
    ''' </summary>
    Private Const State As String = _
        "<Domains UserManager='ADS'><Domain Name='DEMO' Path='LDAP://DC=demo'/><Domain Name='SALES' Path='LDAP://DC=sales'/></Domains>" & _
        "<Users><User Name='DEMO\Ann' Description='Manager' Email='ann@demo.test' Path='LDAP://DC=demo'/>" & _
        "<User Name='DEMO\Bob' Description='Clerk' Email='bob@demo.test' Path='LDAP://DC=demo'/>" & _
        "<User Name='SALES\Cy' Description='Manager' Email='cy@sales.test' Path='LDAP://DC=sales'/></Users>" & _
        "<Groups><Group Name='DEMO\Staff' Description='All staff' Path='LDAP://DC=demo'/><Group Name='SALES\Team' Description='Sales' Path='LDAP://DC=sales'/></Groups>" & _
        "<ProcSets><ProcSet ID='3' Name='Leave' Folder='HR'/><ProcSet ID='4' Name='Order' Folder='Sales'/></ProcSets>" & _
        "<ProcSetPermissions><Permission UserName='DEMO\Ann' ProcSetID='3' Admin='true' Start='true' View='false' ViewPart='true' ServerEvent='true'/>" & _
        "<Permission UserName='DEMO\Bob' ProcSetID='4' Start='true'/><Permission GroupName='DEMO\Staff' ProcSetID='3' View='true'/></ProcSetPermissions>" & _
        "<Worklist><Item ID='1' ProcName='Leave' ActivityName='Approve' EventName='Decide' Folio='Leave Ann' StartDate='2024-03-01T09:00:00' Destination='DEMO\Bob' Status='2'/>" & _
        "<Item ID='2' ProcName='Order' ActivityName='Check' EventName='Review' Folio='Order 17' StartDate='2024-03-10T09:00:00' Destination='SALES\Cy' Status='1'/></Worklist>"

    ''' <summary>
    ''' Reads one property of each element late-bound by name through CallByName and joins the
    ''' values with commas, so one helper serves domains, users, groups and admin permissions; the
    ''' result keeps the collection's own order, which the assertions rely on.
    ''' </summary>
    Private Shared Function Names(ByVal List As IEnumerable, ByVal Name As String) As String
        Return String.Join(",", List.Cast(Of Object)().Select(Function(o) CStr(CallByName(o, Name, CallType.Get))))
    End Function

    <Fact()> Public Sub DirectoryListsDomainsUsersAndGroupsWithFilters()
        Dim manager As K2Manager = ServerTestData.LogOn(State)
        ' The state's UserManager value ADS is expected back as ActiveDirectory; the next test
        ' expects K2 as External.
        Assert.Equal(K2Manager.UserManagerType.ActiveDirectory, manager.GetUserManagerType())
        Dim domains As Domains = manager.GetDomains()
        Assert.Equal("DEMO,SALES", Names(domains, "Name"))
        ' Item is zero-based here: index 1 is the second domain in the state.
        Assert.Equal("LDAP://DC=sales", domains.Item(1).Path)

        ' An empty, "*", "**" or "==" filter means any; the LDAP path narrows from version 2.
        For Each anyFilter As String In New String() {Nothing, "", " * ", "**", "=="}
            ' Each of these filters, including Nothing and one padded with spaces, must return
            ' every user and every group.
            Assert.Equal(3, manager.GetUsers(anyFilter, anyFilter, anyFilter).Count)
            Assert.Equal(2, manager.GetGroups(anyFilter, anyFilter).Count)
        Next
        ' A lower-case part of a name still matches, so the name filter is expected to ignore case
        ' and accept part of the name.
        Assert.Equal("DEMO\Bob", Names(manager.GetUsers("bob"), "Name"))
        ' The second argument filters on description; both users described as Manager come back in
        ' state order.
        Assert.Equal("DEMO\Ann,SALES\Cy", Names(manager.GetUsers("*", "Manager"), "Name"))
        ' The third argument matches part of the email address, which here leaves only the user in
        ' the sales domain.
        Assert.Equal("cy@sales.test", manager.GetUsers("", "", "sales").Item(0).EmailAddress)
        ' Filters combine: any-name and any-email filters, a description and a path in the fourth
        ' argument leave only the manager in the first domain.
        Assert.Equal("DEMO\Ann", Names(manager.GetUsers("**", "Manager", "==", "LDAP://DC=demo"), "Name"))
        ' For groups the path is the third argument, so only the group in the sales domain
        ' remains.
        Dim groups As Groups = manager.GetGroups("==", "", "LDAP://DC=sales")
        Assert.Equal("SALES\Team", groups(0).Name)
        Assert.Equal("Sales", groups(0).Description)
        Assert.Equal("DEMO\Staff", Names(manager.GetGroups("staff", "All"), "Name"))
    End Sub

    ' Below version 2 the LDAP path and the ServerEvent flag stay off the wire; below 4 the worklist status does.
    <Fact()> Public Sub OlderClientVersionsLeaveOutLaterFields()
        ' ServerHost.Execute stamps each reply with the state's ClientVersion, and handlers choose
        ' fields by Reply.Version.
        Dim manager As K2Manager = ServerTestData.LogOn(State.Replace("UserManager='ADS'", "UserManager='K2'"), ClientVersion:=1)
        Assert.Equal(K2Manager.UserManagerType.External, manager.GetUserManagerType())
        ' At version 1 the path is not carried, so it narrows nothing and all three users count.
        Assert.Equal(3, manager.GetUsers("", "", "", "LDAP://DC=sales").Count)
        Assert.Equal(2, manager.GetGroups("", "", "LDAP://DC=sales").Count)
        Dim permission As ProcSetPermissions = manager.GetUserPermissions("DEMO\Ann").Item(0)
        Assert.True(permission.ViewPart)
        ' ServerEvent is true in the state but reads False because the flag is not carried below
        ' version 2, while ViewPart, also true, still arrives.
        Assert.False(permission.ServerEvent)
        ' The first item's state status is 2, read as Allocated in the worklist test, yet without
        ' the status field it is expected as Available.
        Assert.Equal(WorkListItem.WorklistStatus.Available, manager.GetWorkListItems().Item(0).Status)
    End Sub

    <Fact()> Public Sub PermissionsOfUsersAndGroups()
        Dim manager As K2Manager = ServerTestData.LogOn(State)
        ' The lower-case name still finds the user's row, and the group row that covers the same
        ' process set is not counted.
        Dim permissions As Permissions = manager.GetUserPermissions("demo\ann")
        Assert.Equal(1, permissions.Count)
        Dim p As ProcSetPermissions = permissions.Item(0)
        ' ProcessFullName joins the process set's folder and name with a backslash, GroupName is
        ' empty on a user row, and the five flags follow the state; 3L because ProcSetID is a
        ' Long.
        Assert.Equal(New Object() {3L, "Leave", "HR\Leave", "DEMO\Ann", "", True, True, False, True, True}, _
            New Object() {p.ProcSetID, p.ProcessName, p.ProcessFullName, p.UserName, p.GroupName, p.Admin, p.Start, p.View, p.ViewPart, p.ServerEvent})
        ' No permission row names this group, so the result is empty rather than missing.
        Assert.Equal(0, manager.GetGroupPermissions("SALES\Team").Count)

        ' LoadPermissions goes late-bound through the manager; a blank name asks nothing.
        Dim user As User = manager.GetUsers("Bob").Item(0)
        user.LoadPermissions(manager)
        Assert.Equal("Sales\Order", user.Permissions.Item(0).ProcessFullName)
        Dim group As Group = manager.GetGroups("Staff")(0)
        group.LoadPermissions(manager)
        Assert.True(group.Permissions.Item(0).View)
        Assert.Equal("DEMO\Staff", group.Permissions.Item(0).GroupName)
        ' A user made with New has no name, so LoadPermissions asks nothing and Permissions stays
        ' Nothing.
        Dim blank As New User
        blank.LoadPermissions(manager)
        Assert.Null(blank.Permissions)
    End Sub

    <Fact()> Public Sub WorklistFiltersRedirectAndRelease()
        Dim manager As K2Manager = ServerTestData.LogOn(State)
        Dim items As WorkListItems = manager.GetWorkListItems()
        Assert.Equal(2, K2ManagerProcessTests.RoundTrip(items).Count)
        ' Status 2 in the state maps to Allocated, and StartDate is parsed back to the same
        ' DateTime.
        Assert.Equal(New Object() {1L, "Leave", "Approve", "Decide", "Leave Ann", New DateTime(2024, 3, 1, 9, 0, 0), "DEMO\Bob", WorkListItem.WorklistStatus.Allocated}, _
            New Object() {items(0).ID, items(0).ProcName, items(0).ActivityName, items(0).EventName, items(0).Folio, items(0).StartDate, items(0).Destination, items(0).Status})
        ' The first positional argument filters on destination.
        Assert.Equal(2L, manager.GetWorkListItems("SALES\Cy")(0).ID)
        Assert.Equal(1L, manager.GetWorkListItems(ProcessName:="Leave")(0).ID)
        Assert.Equal(2L, manager.GetWorkListItems(ActivityName:="Check", EventName:="Review")(0).ID)
        Assert.Equal(1L, manager.GetWorkListItems(Folio:="Ann")(0).ID)
        ' Filters combine: a destination and a process name that belong to different items match
        ' nothing.
        Assert.Equal(0, manager.GetWorkListItems("DEMO\Bob", "Order").Count)
        ' A from-date between the two start dates keeps only the later item, a to-date there keeps
        ' only the earlier one, and a window between them keeps none.
        Assert.Equal(2L, manager.GetWorkListItems(FromDate:="2024-03-05")(0).ID)
        Assert.Equal(1L, manager.GetWorkListItems(ToDate:="2024-03-05")(0).ID)
        Assert.Equal(0, manager.GetWorkListItems(FromDate:="2024-03-02", ToDate:="2024-03-09").Count)

        ' Redirect returns a value read through CBool; the item is then found under its new
        ' destination.
        Assert.True(CBool(manager.RedirectWorklistItem(1, "DEMO\Ann")))
        Assert.Equal("Leave", manager.GetWorkListItems("DEMO\Ann")(0).ProcName)
        ' Release is expected to put the item back to Available, checked through its folio.
        Assert.True(CBool(manager.ReleaseWorklistItem(1)))
        Assert.Equal(WorkListItem.WorklistStatus.Available, manager.GetWorkListItems(Folio:="Leave")(0).Status)
        ' An item the server does not have gives False.
        Assert.False(CBool(manager.ReleaseWorklistItem(9)))
        Assert.False(CBool(manager.RedirectWorklistItem(9, "DEMO\Ann")))
    End Sub

    <Fact()> Public Sub AdminUsersReadUpdatedAndRemoved()
        ' This state holds only admin users; each row's Admin and Export attributes feed the
        ' matching AdminPermission flags.
        Dim manager As K2Manager = ServerTestData.LogOn("<AdminUsers><AdminUser Name='DEMO\Administrator' Admin='true' Export='true'/><AdminUser Name='DEMO\Bob' Admin='true' Export='false'/></AdminUsers>")
        Dim admins As AdminPermissions = manager.GetAdminPermissions()
        Assert.Equal("DEMO\Administrator,DEMO\Bob", Names(admins, "UserName"))
        Assert.False(admins.Item(1).Export)

        ' The returned objects are changed in place and a new one is added, then the whole
        ' collection is sent: existing rows are expected to update and the new one to follow them.
        admins.Item(1).Admin = False
        admins.Item(1).Export = True
        ' Only Export is set on the new entry, so its Admin is expected to read False afterwards.
        Dim ann As New AdminPermission
        ann.UserName = "DEMO\Ann"
        ann.Export = True
        admins.Add(ann)
        Assert.True(manager.UpdateAdminUsers(admins))
        admins = manager.GetAdminPermissions()
        Assert.Equal("DEMO\Administrator,DEMO\Bob,DEMO\Ann", Names(admins, "UserName"))
        Assert.Equal(New Boolean() {False, True, False, True}, New Boolean() {admins.Item(1).Admin, admins.Item(1).Export, admins.Item(2).Admin, admins.Item(2).Export})

        ' Removing a known name gives True and an unknown name gives False.
        Assert.True(manager.RemoveAdminUsers("DEMO\Bob"))
        Assert.False(manager.RemoveAdminUsers("DEMO\Nobody"))
        ' The logged-on user cannot remove itself, whatever the case or spaces.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() manager.RemoveAdminUsers(" demo\administrator "))
        Assert.Equal("The Currently logged on user cannot delete itself from the Admin users", ex.Message)
        ' The refused self-removal leaves the list as it was after the removal above.
        Assert.Equal("DEMO\Administrator,DEMO\Ann", Names(manager.GetAdminPermissions(), "UserName"))
    End Sub

    <Fact()> Public Sub ExportSendsXmlAndReferencedFiles()
        ' An empty state means the Exports element read below can come only from this export.
        Dim manager As K2Manager = ServerTestData.LogOn("")
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllBytes(Path.Combine(folder, "One.dll"), New Byte() {1, 2, 3})
        ' A zero-length file checks that an empty reference is kept with an empty Bytes attribute.
        File.WriteAllBytes(Path.Combine(folder, "Two.dll"), New Byte() {})
        Dim exported As New Export
        exported.Xml = "<Export Process='Leave'/>"
        exported.AddReference(Path.Combine(folder, "One.dll"))
        exported.AddReference(Path.Combine(folder, "Two.dll"))
        ' A missing file is refused when added, so it never joins the export.
        Assert.Throws(Of FileNotFoundException)(Sub() exported.AddReference(Path.Combine(folder, "Missing.dll")))
        Assert.True(manager.Export(exported))

        ' ServerHost.Load caches one host per full data path, so this returns the same in-memory
        ' state the manager's commands just changed.
        Dim kept As Xml.XmlElement = DirectCast(WorkflowServer.ServerHost.Load().Data.SelectSingleNode("Exports/Export"), Xml.XmlElement)
        Assert.Equal("<Export Process='Leave'/>", kept.GetAttribute("Xml"))
        Dim files As Xml.XmlNodeList = kept.SelectNodes("File")
        Assert.Equal(2, files.Count)
        Assert.Equal("One.dll", files(0).Attributes("Name").Value)
        ' The file content is kept as Base64 text.
        Assert.Equal(New Byte() {1, 2, 3}, Convert.FromBase64String(files(0).Attributes("Bytes").Value))
        ' Both sides are formatted with "s", so only whole seconds of the write time are compared.
        Assert.Equal(File.GetLastWriteTime(Path.Combine(folder, "One.dll")).ToString("s"), DateTime.Parse(files(0).Attributes("Date").Value, Globalization.CultureInfo.InvariantCulture).ToString("s"))
        Assert.Equal("", files(1).Attributes("Bytes").Value)
        Directory.Delete(folder, True)
    End Sub
End Class
